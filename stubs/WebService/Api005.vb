' Stand-in for 005's (AccessUpload_dalsarex) REST service of the access-control system, served under /005/:
' GET dzsqm/<access code> answers the address list held below for a known access code;
' POST MJSB_register, RY_checkin, RY_checkout and RY_pass take an <xml> body, check its required fields
' and answer <xml><state/><returnmsg/></xml> (state 1 done, 0 refused), keeping what they registered.
Module Api005

    ''' <summary>The addresses each known access code (mjxtsqm) may use: code, full address, kind (lb).</summary>
    Private ReadOnly Addresses As New Dictionary(Of String, String()()) From {
        {"YOUR_ACCESS_CODE", {
            New String() {"ADDR_CODE_1", "示例省示例市示例区示例大道100号", "1"},
            New String() {"ADDR_CODE_2", "示例省示例市示例区示例大道100号", "2"},
            New String() {"ADDR_CODE_3", "示例省示例市示例区示例大道100号101房", "2"}}}}

    Private ReadOnly Required As New Dictionary(Of String, String()) From {
        {"MJSB_register", {"mjsbbh", "mjwzmc", "dzbmsqm", "mjxtsqm", "djsj"}},
        {"RY_checkin", {"dzbmsqm", "mjxtsqm", "djsj", "zjhm", "zjzl", "xm"}},
        {"RY_checkout", {"dzbmsqm", "mjxtsqm", "zxsj", "zjhm", "zjzl"}},
        {"RY_pass", {"mjsbbh", "mjxtsqm", "zjhm", "zjzl", "xm", "crlx", "crsj"}}}

    ''' <summary>Registered door devices (mjsbbh) and checked-in persons (address|id number).</summary>
    Private ReadOnly Doors As New HashSet(Of String)
    Private ReadOnly Persons As New HashSet(Of String)

    Public Function Handle(req As Request) As Reply
        If req.Path.StartsWith("dzsqm/") Then Return AddressList(req.Path.Substring(6))
        If Not Required.ContainsKey(req.Path) Then Return New Reply(404, "no such API: " & req.Path, "text/plain")
        Dim x As System.Xml.Linq.XElement
        Try
            x = System.Xml.Linq.XElement.Parse(req.Body)
        Catch ex As Exception
            Return Result(False, "报文不是XML: " & ex.Message)
        End Try
        Dim v = Function(name As String) If(x.Element(name) Is Nothing, "", x.Element(name).Value.Trim())
        Dim missing = Required(req.Path).Where(Function(n) v(n) = "").ToArray()
        If missing.Length > 0 Then Return Result(False, "缺少字段: " & String.Join(",", missing))
        If Not Addresses.ContainsKey(v("mjxtsqm")) Then Return Result(False, "门禁系统授权码无效: " & v("mjxtsqm"))
        Dim addr = v("dzbmsqm")
        If addr <> "" AndAlso Not Addresses(v("mjxtsqm")).Any(Function(a) a(0) = addr) Then Return Result(False, "地址编码不属于该授权码: " & addr)
        SyncLock Doors
            Select Case req.Path
                Case "MJSB_register"
                    Doors.Add(v("mjsbbh"))
                    Return Result(True, "门禁设备 " & v("mjsbbh") & " (" & v("mjwzmc") & ") 已注册")
                Case "RY_checkin"
                    Persons.Add(addr & "|" & v("zjhm"))
                    Return Result(True, v("xm") & " (" & v("zjhm") & ") 已登记到 " & addr)
                Case "RY_checkout"
                    If Not Persons.Remove(addr & "|" & v("zjhm")) Then Return Result(False, v("zjhm") & " 未登记在 " & addr)
                    Return Result(True, v("zjhm") & " 已从 " & addr & " 注销")
                Case Else
                    If Not Doors.Contains(v("mjsbbh")) Then Return Result(False, "门禁设备未注册: " & v("mjsbbh"))
                    Return Result(True, v("xm") & If(v("crlx") = "0", " 进入 ", " 离开 ") & v("mjsbbh") & " " & v("crsj"))
            End Select
        End SyncLock
    End Function

    Private Function AddressList(code As String) As Reply
        If Not Addresses.ContainsKey(code) Then Return Result(False, "门禁系统授权码无效: " & code)
        Dim x As New System.Xml.Linq.XElement("xml", New System.Xml.Linq.XElement("mjxtsqm", code),
            Addresses(code).Select(Function(a) New System.Xml.Linq.XElement("item",
                New System.Xml.Linq.XElement("dzbmsqm", a(0)), New System.Xml.Linq.XElement("xxdz", a(1)), New System.Xml.Linq.XElement("lb", a(2)))))
        Return New Reply(x.ToString(), "text/xml")
    End Function

    Private Function Result(ok As Boolean, msg As String) As Reply
        Dim x As New System.Xml.Linq.XElement("xml", New System.Xml.Linq.XElement("state", If(ok, "1", "0")), New System.Xml.Linq.XElement("returnmsg", msg))
        Return New Reply(x.ToString(), "text/xml")
    End Function
End Module
