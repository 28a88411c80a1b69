' Stand-in for 002's web service (the real-name registration .asmx endpoints under /002/).
' Each endpoint reads the form field "Json" ({Account, Password, ..., param: [...]}), checks the account,
' and answers as an .asmx does: an XML <string> holding a JSON array, one {InfoID, ReturnCode, ReturnMsg}
' per item received ("1" accepted, "0" refused with the reason). People and groups are kept in memory,
' so later calls are checked against what earlier ones sent.
Module Api002

    Const Account As String = "YOUR_ACCOUNT"
    Const Password As String = "YOUR_PASSWORD"

    ReadOnly People As New HashSet(Of String)
    ReadOnly Groups As New HashSet(Of String)
    ReadOnly Members As New HashSet(Of String)
    ReadOnly Json As New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Function Handle(req As Request) As Reply
        Dim endpoint = req.Path.Substring(req.Path.LastIndexOf("/"c) + 1)
        Dim post As Dictionary(Of String, Object)
        Try
            post = Json.Deserialize(Of Dictionary(Of String, Object))(req.Form("Json"))
        Catch ex As Exception
            Return New Reply(500, "missing or bad form field Json: " & ex.Message, "text/plain")
        End Try
        Dim items As IList = If(post.ContainsKey("param"), TryCast(post("param"), IList), Nothing)
        If items Is Nothing Then items = New Object() {}
        Dim results As New List(Of Object)
        For Each o In items
            Dim item = DirectCast(o, Dictionary(Of String, Object))
            Dim id = If(Field(item, "InfoID"), Field(item, "UserIdendity"))
            Dim err As String
            If Field(post, "Account") <> Account OrElse Field(post, "Password") <> Password Then
                err = "账号或密码错误"
            Else
                err = Check(endpoint, item)
            End If
            results.Add(New With {.InfoID = id, .ReturnCode = If(err Is Nothing, "1", "0"), .ReturnMsg = If(err, "成功")})
        Next
        Return New Reply("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
                         "<string xmlns=""http://tempuri.org/"">" & Security.SecurityElement.Escape(Json.Serialize(results)) & "</string>", "text/xml")
    End Function

    Private Function Field(d As Dictionary(Of String, Object), key As String) As String
        Dim v As Object = Nothing
        If d Is Nothing OrElse Not d.TryGetValue(key, v) Then Return Nothing
        Return TryCast(v, String)
    End Function

    ''' <summary>Nothing when the item is accepted (and recorded), else why it is refused.</summary>
    Private Function Check(endpoint As String, item As Dictionary(Of String, Object)) As String
        Dim person = Field(item, "UserIdendity"), group = Field(item, "GroupName")
        SyncLock People
            Select Case endpoint
                Case "UserInfoCode"
                    If String.IsNullOrEmpty(person) OrElse String.IsNullOrEmpty(Field(item, "UserName")) Then Return "身份证号和姓名不能为空"
                    People.Add(person)
                Case "PushGroupGoCode"
                    If String.IsNullOrEmpty(group) Then Return "班组名称不能为空"
                    Groups.Add(group)
                Case "PushWorkUserGoCode"
                    If Not People.Contains(person) Then Return "人员不存在：" & person
                    If Not Groups.Contains(group) Then Return "班组不存在：" & group
                    Members.Add(person)
                Case "PushKaoQinCode"
                    If Not People.Contains(person) Then Return "人员不存在：" & person
                    If Field(item, "ISExitPic") = "1" AndAlso Not IsImage(Field(item, "capture")) Then Return "抓拍照片不是图片"
                Case "UserInfoFileCode"
                    If Not People.Contains(person) Then Return "人员不存在：" & person
                    If Not IsImage(Field(item, "FileContent")) Then Return "文件内容不是图片"
                Case "GroupUserOutCode"
                    If Not Members.Remove(person) Then Return "人员不在班组中：" & person
                Case "PushGroupOutCode"
                    If Not Groups.Remove(group) Then Return "班组不存在：" & group
                Case Else
                    Return "未知接口：" & endpoint
            End Select
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>True when the Base64 text decodes to a JPEG, PNG, GIF or BMP.</summary>
    Private Function IsImage(b64 As String) As Boolean
        Try
            Dim b = Convert.FromBase64String(b64)
            Return b.Length > 4 AndAlso ((b(0) = &HFF AndAlso b(1) = &HD8) OrElse (b(1) = &H50 AndAlso b(2) = &H4E) OrElse
                                         (b(0) = &H47 AndAlso b(1) = &H49) OrElse (b(0) = &H42 AndAlso b(1) = &H4D))
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
