' Stand-in for 003's web service (/003/: login.json, rental/, people/, card/ add, update and cancel,
' record/add.json and the multipart record/addPic.json).
' Login checks loginId/loginPwd from the form field "User" and sets a session cookie; every other call
' without that cookie is refused. Each call reads its JSON form field, and answers
' {results, loginstat, resultCodes}: results a JSON array of {code, msg, systemid}, one per item received.
' add issues a systemid, update and cancel need one that add issued (and not yet cancelled).
Module Api003

    Const LoginId As String = "<login-id>"
    Const LoginPwd As String = "<password>"

    ReadOnly Sessions As New HashSet(Of String)
    ''' <summary>systemid → kind ("rental", "people", "card", "record") of what is held.</summary>
    ReadOnly Held As New Dictionary(Of String, String)
    ReadOnly Json As New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Function Handle(req As Request) As Reply
        If req.Path = "login.json" Then Return Login(req)
        Dim session As String = Nothing
        If Not req.Cookies.TryGetValue("JSESSIONID", session) OrElse Not Sessions.Contains(session) Then
            Return Answer(Nothing, "0", "-1", "未登录")
        End If
        Dim slash = req.Path.IndexOf("/"c)
        Dim kind = If(slash < 0, "", req.Path.Substring(0, slash))
        Dim action = req.Path.Substring(slash + 1)
        If req.Path = "record/addPic.json" Then
            Dim id As String = Nothing
            req.Form.TryGetValue("systemid", id)
            Dim pic As Byte() = Nothing
            If Not req.Files.TryGetValue("pic", pic) OrElse pic.Length = 0 Then Return Answer(Nothing, "1", "0", "没有照片")
            SyncLock Held
                If id Is Nothing OrElse Not Held.ContainsKey(id) OrElse Held(id) <> "record" Then Return Answer(Nothing, "1", "0", "刷卡记录不存在：" & id)
            End SyncLock
            Return Answer({Result("1", "照片已收到：" & pic.Length & "字节", id)}, "1")
        End If
        If Not {"rental", "people", "card", "record"}.Contains(kind) OrElse Not {"add.json", "update.json", "cancel.json"}.Contains(action) Then
            Return New Reply(404, "no such API: " & req.Path, "text/plain")
        End If
        If req.Form.Count = 0 Then Return Answer(Nothing, "1", "0", "没有数据")
        Dim items As New List(Of Object)
        Try
            Dim v = Json.DeserializeObject(req.Form.Values.First())
            If TypeOf v Is IList Then items.AddRange(DirectCast(v, IList).Cast(Of Object)()) Else items.Add(v)
        Catch ex As Exception
            Return Answer(Nothing, "1", "0", "数据格式错误：" & ex.Message)
        End Try
        Dim results As New List(Of Object)
        SyncLock Held
            For Each o In items
                Dim item = TryCast(o, Dictionary(Of String, Object))
                Dim id As String = Nothing
                Dim key = If(item Is Nothing, Nothing, item.Keys.FirstOrDefault(Function(k) k.ToLower() = "systemid"))
                If key IsNot Nothing Then id = TryCast(item(key), String)
                If action = "add.json" Then
                    id = Guid.NewGuid().ToString()
                    Held(id) = kind
                    results.Add(Result("1", "新增成功", id))
                ElseIf id Is Nothing OrElse Not Held.ContainsKey(id) OrElse Held(id) <> kind Then
                    results.Add(Result("0", "systemid不存在：" & id, id))
                Else
                    If action = "cancel.json" Then Held.Remove(id)
                    results.Add(Result("1", If(action = "cancel.json", "注销成功", "修改成功"), id))
                End If
            Next
        End SyncLock
        Return Answer(results, "1")
    End Function

    Private Function Login(req As Request) As Reply
        Dim user As Dictionary(Of String, Object) = Nothing
        Try
            user = Json.Deserialize(Of Dictionary(Of String, Object))(req.Form("User"))
        Catch ex As Exception
        End Try
        If user Is Nothing OrElse CStr(user("loginId")) <> LoginId OrElse CStr(user("loginPwd")) <> LoginPwd Then
            Return Answer(Nothing, "0", "0", "用户名或密码错误")
        End If
        Dim session = Guid.NewGuid().ToString("N")
        SyncLock Sessions
            Sessions.Add(session)
        End SyncLock
        Dim r = Answer(Nothing, "1", "1", "登录成功")
        r.SetCookie = "JSESSIONID=" & session & "; Path=/003/; HttpOnly"
        Return r
    End Function

    Private Function Result(code As String, msg As String, systemid As String) As Object
        Return New With {.code = code, .msg = msg, .systemid = systemid}
    End Function

    ''' <summary>The reply: results (a JSON array as text) and the same array as resultCodes; with no results, one {code, msg}.</summary>
    Private Function Answer(results As IEnumerable(Of Object), loginstat As String, Optional code As String = Nothing, Optional msg As String = Nothing) As Reply
        If results Is Nothing Then results = {Result(code, msg, Nothing)}
        Return New Reply(Json.Serialize(New With {.results = Json.Serialize(results), .loginstat = loginstat, .resultCodes = results}))
    End Function

End Module
