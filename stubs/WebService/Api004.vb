' Stand-in for 004's (AccessUpload_LANRENEX) real-name labour web API, served under /004/:
' UploadSmz/GetSmzUploadState, GetBaseDataDictionary, UploadWorkerInfo and UploadAttendance.
' Each request carries api_key, api_version, timestamp and signature (query or form) and a JSON body;
' the signature is checked as the client makes it: MD5 (hex) over UTF-8 of
' api_key + each key and value in key order (signature left out, body "{}" when empty) + api_key.
' Answers {result, message, detail_message, result_data} ("true"/"false"), computed from the request.
Module Api004

    Private ReadOnly ApiKeys As New HashSet(Of String) From {"YOUR-API-KEY"}

    ''' <summary>The base-data dictionary by type: (orders, value).</summary>
    Private ReadOnly BaseData As New Dictionary(Of String, String()()) From {
        {"1", {New String() {"1", "泥水工"}, New String() {"2", "木工"}, New String() {"3", "钢筋工"}, New String() {"4", "电工"}}},
        {"2", {New String() {"1", "管理人员"}, New String() {"2", "建筑工人"}}}}

    ''' <summary>Workers received (id_code → guid) and attendance records received.</summary>
    Private ReadOnly Workers As New Dictionary(Of String, String)
    Private Attendance As Integer

    Private ReadOnly Json As New System.Web.Script.Serialization.JavaScriptSerializer()

    Public Function Handle(req As Request) As Reply
        Dim par As New SortedDictionary(Of String, String)
        For Each kv In req.Query.Concat(req.Form)
            par(kv.Key) = kv.Value
        Next
        If Not par.ContainsKey("body") Then par("body") = If(req.Form.Count > 0 OrElse req.Body = "", "{}", req.Body)
        For Each k In {"api_key", "api_version", "timestamp", "signature"}
            If Not par.ContainsKey(k) OrElse par(k) = "" Then Return Result(False, "缺少参数 " & k)
        Next
        If Not ApiKeys.Contains(par("api_key")) Then Return Result(False, "api_key 无效")
        If par("signature") <> Signature(par) Then Return Result(False, "签名错误")
        Dim body As Dictionary(Of String, Object)
        Try
            body = Json.Deserialize(Of Dictionary(Of String, Object))(par("body"))
        Catch ex As Exception
            Return Result(False, "body 不是 JSON", ex.Message)
        End Try
        Dim v = Function(k As String) If(body.ContainsKey(k) AndAlso body(k) IsNot Nothing, body(k).ToString(), "")
        SyncLock Workers
            Select Case req.Path
                Case "UploadSmz/GetSmzUploadState"
                    Return Result(True, "同步状态", Json.Serialize(New With {.worker_count = Workers.Count, .attendance_count = Attendance}))
                Case "UploadSmz/GetBaseDataDictionary"
                    If Not BaseData.ContainsKey(v("type")) Then Return Result(False, "没有该类型的基础数据: " & v("type"))
                    Return Result(True, "基础数据", BaseData(v("type")).Select(Function(a) New With {.orders = a(0), .value = a(1)}).ToList())
                Case "UploadSmz/UploadWorkerInfo"
                    Dim missing = {"guid", "project_id", "id_code", "emp_name"}.Where(Function(k) v(k) = "").ToArray()
                    If missing.Length > 0 Then Return Result(False, "缺少字段: " & String.Join(",", missing))
                    Workers(v("id_code")) = v("guid")
                    Return Result(True, "人员 " & v("emp_name") & " 已上传", New With {.guid = v("guid")})
                Case "UploadSmz/UploadAttendance"
                    Dim logs = TryCast(If(body.ContainsKey("passedlog_list"), body("passedlog_list"), Nothing), ArrayList)
                    If v("device_id") = "" OrElse logs Is Nothing OrElse logs.Count = 0 Then Return Result(False, "缺少 device_id 或 passedlog_list")
                    Dim unknown = logs.Cast(Of Dictionary(Of String, Object)).Select(Function(d) CStr(d("person_id"))).Where(Function(p) Not Workers.ContainsKey(p)).Distinct().ToArray()
                    If unknown.Length > 0 Then Return Result(False, "人员未上传: " & String.Join(",", unknown))
                    Attendance += logs.Count
                    Return Result(True, logs.Count & " 条考勤已上传")
                Case Else
                    Return New Reply(404, "no such API: " & req.Path, "text/plain")
            End Select
        End SyncLock
    End Function

    Private Function Signature(par As SortedDictionary(Of String, String)) As String
        Dim sb As New StringBuilder(par("api_key"))
        For Each kv In par
            If kv.Key <> "signature" Then sb.Append(kv.Key).Append(kv.Value)
        Next
        sb.Append(par("api_key"))
        Using md5 = Security.Cryptography.MD5.Create()
            Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString())).Select(Function(b) b.ToString("X2")))
        End Using
    End Function

    Private Function Result(ok As Boolean, message As String, Optional data As Object = Nothing) As Reply
        Return New Reply(Json.Serialize(New With {.result = If(ok, "true", "false"), .message = message,
            .detail_message = If(TypeOf data Is String AndAlso Not ok, data, ""), .result_data = If(ok, data, Nothing)}))
    End Function
End Module
