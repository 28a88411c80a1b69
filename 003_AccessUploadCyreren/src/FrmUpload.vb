' Drives a client for an HTTP data-receiving service from one form: a login, then add, update and
' cancel calls for houses, people and cards, then swipe records with a photo upload. Every request
' goes through HttpWebResponseUtility.CreatePostHttpResponse as a POST to mWebURL plus a relative
' path, and each body is one JSON string in a form field. The handlers share state in fields:
' login fills mLoginCookies, and each add fills Houses, Peoples or Cards with the records the
' server accepted. Update and cancel read those fields and send the stored records back, and
' cancel clears its field. So the calls must run in this order: login first, then add, then edit
' or delete.
Imports System.Net
Imports System.IO
Imports System.Text
Imports ClownFish
Imports DataTool
Imports AccessUpload_Cyreren.Model

Public Class FrmUpload

    ''' <summary>
    ''' Stays Nothing until a login succeeds, and nothing in this file sets it back, so login works
    ''' once per form instance. Every other handler refuses to run while it is Nothing and passes it
    ''' as the cookie collection of each request, which is how later calls carry the login session.
    ''' </summary>
    Dim mLoginCookies As CookieCollection
    ''' <summary>
    ''' Every endpoint URL is built from this base: the setting WebURL, by default the address below.
    ''' </summary>
    ReadOnly mWebURL As String = If(String.IsNullOrEmpty(GetXMLSettring("WebURL")), "https://203.0.113.10:8444/dataRecv/", GetXMLSettring("WebURL"))

#Region "登录"
    ''' <summary>
    ''' Posts the login JSON and checks the reply. It counts as a success only when all three of
    ''' these hold: the HTTP status is 200, the body is non-empty and parses, and the first entry of
    ''' resultCodes has code "1". Only then are the response cookies copied into mLoginCookies.
    ''' </summary>
    Private Sub ButLogin_Click(sender As Object, e As EventArgs) Handles ButLogin.Click
        Dim url As String = mWebURL & "login.json"
        Const loginId As String = "<login-id>"
        Const loginPwd As String = "<password>"

        ' sysTime uses the 14-digit pattern yyyyMMddHHmmss, the same pattern the other handlers
        ' use for GXSJ.
        Dim User = New LoginUserInfo With {.loginId = loginId, .loginPwd = loginPwd, .sysTime = Now.ToString("yyyyMMddHHmmss")}
        Dim postDataStr As String = ToJSON(User)

        ' The JSON is built before this check, but an existing login returns here before any
        ' request is sent.
        If mLoginCookies IsNot Nothing Then
            MsgboxTip("已登录，请勿重复登录！")
            Return
        End If

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("User", postDataStr)
            ' The login request passes Nothing for cookies because none exist yet. The whole
            ' LoginUserInfo JSON travels in a single form field named "User". The value 15000 is
            ' passed as the timeout argument, as in every other request in this file.
            Dim response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, Nothing)
            Using response
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(response, HttpWebResponseUtility.GetResponseEncoding(response))

                Dim srvResult As ServerResult = Nothing
                ' An empty body leaves srvResult as Nothing, and the check below then turns even
                ' an HTTP 200 into a failure. CreateResultCodes has to run before resultCodes is
                ' read, which is why it follows FromJson at once here and in every handler.
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If response.StatusCode = HttpStatusCode.OK Then
                    If srvResult Is Nothing Then
                        MsgboxErr("登录失败！")
                        Return
                    End If

                    ' Only the first result code decides whether the login succeeded; any further
                    ' entries are ignored.
                    If srvResult.resultCodes(0).code = "1" Then
                        ' The Set-Cookie header is cut on ";" into name=value pieces. Path and
                        ' Domain pieces and flags without "=" (HttpOnly) are skipped, and every other
                        ' piece becomes its own cookie.
                        Dim SetCookies() As String = response.Headers("Set-Cookie").SplitTrim(";")
                        mLoginCookies = New CookieCollection
                        For Each Cook In SetCookies
                            ' A piece with no "=" gives -1 and is skipped. The name ends at the
                            ' first "=", so a value that itself contains "=" stays whole. For
                            ' example, "sid=a=b" gives name "sid" and value "a=b".
                            Dim indexPos As Integer = Cook.IndexOf("=")
                            If indexPos < 0 Then Continue For
                            Dim CookKey As String = Cook.Substring(0, indexPos)
                            Dim CookValue As String = Cook.Substring(CookKey.Length + 1)
                            CookKey = CookKey.Trim
                            ' IsSame is given "Path" and "Domain", and a piece whose name matches
                            ' either is skipped. For example, "sid=abc; Path=/x; HttpOnly" leaves
                            ' only the cookie sid.
                            If CookKey.IsSame("Path") Or CookKey.IsSame("Domain") Then
                                Continue For
                            End If
                            ' Each cookie gets path "/" and the host of mWebURL as its domain,
                            ' instead of any Path or Domain the server sent. This lets the
                            ' collection match every endpoint built from the same base address.
                            Dim nCook As New Cookie(CookKey, CookValue, "/", New Uri(mWebURL).Host)

                            mLoginCookies.Add(nCook)
                        Next
                        MsgboxTip("登录成功")
                    Else
                        MsgboxErr("登录失败！")
                    End If
                Else
                    ' CInt turns the status enum into its number, so a server error reads as, for
                    ' example, 500 at the end of the message.
                    MsgboxErr("登录失败！原因：" & CInt(response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            ' Any exception lands here and is shown with its full text, including the stack trace.
            ' That covers network errors, a timeout and a body FromJson cannot parse.
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The two message helpers differ only in icon and caption; every handler uses MsgboxTip for
    ''' notices and MsgboxErr for failures.
    ''' </summary>
    Private Sub MsgboxTip(sTip As String)
        MsgBox(sTip, MsgBoxStyle.Information, "提示")
    End Sub
    Private Sub MsgboxErr(sTip As String)
        MsgBox(sTip, MsgBoxStyle.Critical, "错误")
    End Sub
#End Region


#Region "新增，修改，删除房屋"
    ''' <summary>
    ''' Sends two sample House records to rental/add.json. Each entry the server accepts is kept in
    ''' Houses together with its returned systemid, so the edit and delete buttons can refer to it
    ''' later.
    ''' </summary>
    Private Sub ButAddHouse_Click(sender As Object, e As EventArgs) Handles ButAddHouse.Click
        Dim url As String = mWebURL & "rental/add.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If

        ' Ist(1) declares an upper bound of 1, so the array holds two records, indices 0 and 1.
        Dim Ist(1) As House
        For i = 0 To 1
            Ist(i) = New House
            With Ist(i)
                ' CJID and FWBM vary by i: record 1 gets CJID "1" and FWBM "GDSDBJ000001". That
                ' FWBM is the same value the people, card and swipe-record samples below send.
                .CJID = CStr(i)
                .FWBM = "GDSDBJ00000" & i
                .FH = "102"
                .JZ = "205"
                .PCS = "北滘"
                .JW = "440606205002"
                .SSJWS = "440606530000101"
                .SSJWQDM = "CJ44060653000003"
                .FCDZ = "东南路9号"
                .CZWDJH = ""
                .WZXM = "王某某"
                .XB = "1"
                .GMSFHM = "000000199001011234"
                .HZDZ = "佛山"
                .XZDZ = ""
                .GLR = "管理员"
                .GLRGH = ""
                .GLRSJ = ""
                .JZXZ = "01"
                .FWXZ = "3"
                .ZFSS = "02"
                .GLJB = "0"
                .CZSX = ""
                .FX = "04"
                .MJ = "100"
                .ZX = "南"

                ' GXSJ is stamped with the local time when the button is clicked, in
                ' yyyyMMddHHmmss form.
                .GXSJ = Now.ToString("yyyyMMddHHmmss")
            End With
        Next


        ' The whole array becomes one JSON array string and is posted in the form field "datas";
        ' the other add, update and cancel calls use the same field.
        Dim postDataStr As String = ToJSON(Ist)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                ' The check for an empty body comes before the status check. A non-200 reply with
                ' no body therefore shows the plain failure message, with no status number.
                If srvResult Is Nothing Then
                    MsgboxErr("添加房屋失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("添加房屋指令成功！")

                    Dim StrBuilder As New StringBuilder
                    StrBuilder.AppendLine(result)
                    ' Houses is sized to the number of records sent and replaces any earlier
                    ' contents, even ones that were never deleted.
                    ReDim Houses(Ist.Length - 1)


                    Dim curIndex As Integer = 0
                    Dim arrregIndex As Integer = 0
                    ' Result codes are matched to the sent records by position through
                    ' arrregIndex. Accepted ones are packed to the front through curIndex. For
                    ' example, codes ["0","1"] put a copy of Ist(1) with its systemid into
                    ' Houses(0) and leave Houses(1) as Nothing.
                    For Each Ist2 In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist2.code, Ist2.msg, Ist2.systemid))
                        If Ist2.code = "1" Then
                            Houses(curIndex) = New HouseDetial
                            With Houses(curIndex)
                                .CopyByBase(Ist(arrregIndex))
                                .SYSTEMID = Ist2.systemid
                            End With
                            curIndex = curIndex + 1
                        End If
                        arrregIndex = arrregIndex + 1
                    Next
                    ' When no entry was accepted, Houses becomes Nothing, so edit and delete show
                    ' "请先添加房屋" instead of sending an empty list.
                    If curIndex = 0 Then
                        Erase Houses
                        Houses = Nothing
                    End If
                    TxtLog.Text = StrBuilder.ToString
                Else
                    MsgboxErr("添加房屋失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Holds the houses the server accepted, packed from index 0. Any empty slots are at the end
    ''' and hold Nothing. The field is Nothing when there are no houses.
    ''' </summary>
    Dim Houses() As HouseDetial


    ''' <summary>
    ''' Changes a few fields on the stored houses and posts them to rental/update.json. Each
    ''' returned result code is only logged.
    ''' </summary>
    Private Sub ButEditHouse_Click(sender As Object, e As EventArgs) Handles ButEditHouse.Click
        Dim url As String = mWebURL & "rental/update.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If
        If Houses Is Nothing Then
            MsgboxTip("请先添加房屋！")
            Return
        End If

        ' The loop stops at the first Nothing. This relies on the add handler having packed
        ' accepted records to the front.
        For i = 0 To Houses.Length - 1
            If Houses(i) Is Nothing Then
                Exit For
            End If
            With Houses(i)
                ' Appends i as a decimal number, so the house at index 0 gets "GDSDCC000000". FH,
                ' JZ and GXSJ are also overwritten, while SYSTEMID is kept from the add.
                .FWBM = "GDSDCC00000" & i
                .FH = "122"
                .JZ = "305"

                .GXSJ = Now.ToString("yyyyMMddHHmmss")
            End With
        Next

        ' The whole Houses array is serialized, including any trailing slots that are still
        ' Nothing.
        Dim postDataStr As String = ToJSON(Houses)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If srvResult Is Nothing Then
                    MsgboxErr("修改房屋失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("修改房屋指令成功！")

                    Dim StrBuilder As New StringBuilder
                    StrBuilder.AppendLine(result)
                    For Each Ist In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist.code, Ist.msg, Ist.systemid))
                    Next
                    TxtLog.Text = StrBuilder.ToString()
                Else
                    MsgboxErr("修改房屋失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Builds a HouseMini from each stored house and posts them to rental/cancel.json. When the
    ''' server answers with HTTP 200, the stored list is dropped.
    ''' </summary>
    Private Sub ButDeleteHouse_Click(sender As Object, e As EventArgs) Handles ButDeleteHouse.Click
        Dim url As String = mWebURL & "rental/cancel.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If
        If Houses Is Nothing Then
            MsgboxTip("请先添加房屋！")
            Return
        End If

        ' HouseMinis starts with the same length as Houses. regIndex counts how many slots get
        ' filled before the first Nothing.
        Dim HouseMinis(Houses.Length - 1) As HouseMini
        Dim regIndex As Integer = 0
        For i = 0 To Houses.Length - 1
            If Houses(i) Is Nothing Then
                Exit For
            End If
            HouseMinis(i) = New HouseMini
            HouseMinis(i).CopyByDetial(Houses(i))
            regIndex = regIndex + 1
        Next
        ' Shrinks the array to the filled count. For example, Houses of length 2 with one accepted
        ' entry gives regIndex 1 and ReDim Preserve HouseMinis(0), so only one element is posted.
        ReDim Preserve HouseMinis(regIndex - 1)


        Dim postDataStr As String = ToJSON(HouseMinis)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If srvResult Is Nothing Then
                    MsgboxErr("删除房屋失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("删除房屋指令成功！")

                    Dim StrBuilder As New StringBuilder
                    StrBuilder.AppendLine(result)
                    For Each Ist In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist.code, Ist.msg, Ist.systemid))
                    Next
                    ' Houses is cleared on any HTTP 200, whatever the per-entry codes say. Editing
                    ' or deleting again then needs a new add.
                    Erase Houses
                    Houses = Nothing
                    TxtLog.Text = StrBuilder.ToString()
                Else
                    MsgboxErr("删除房屋失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try
    End Sub

#End Region

#Region "新增，修改，删除人员"

    ''' <summary>
    ''' Sends two sample People records to people/add.json. Accepted entries are kept in Peoples
    ''' with their systemid, using the same positional matching as the house add.
    ''' </summary>
    Private Sub butAddPeople_Click(sender As Object, e As EventArgs) Handles butAddPeople.Click
        Dim url As String = mWebURL & "people/add.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If

        Dim Ist(1) As People
        For i = 0 To 1
            Ist(i) = New People
            With Ist(i)
                ' Gives "people00000" for i = 0 and "people00001" for i = 1. RYBH and CJID
                ' therefore differ between the two records, while FWBM stays the same.
                .CJID = "people0000" & i
                .FWBM = "GDSDBJ000001"
                .FH = "18002"
                .RYBH = "开发000" & i
                .RYLB = "0"
                .XM = "李小红"
                .XB = "2"
                .GMSFHM = "000000199001011234"
                .GJ = "CHN"
                .MZ = "汉族"
                .HZDZ = "中山"
                .CSRQ = "19900101"
                .JZSJ = "20170101"
                .RYZF = "2"
                .SFZX = "0"
                ' GXSJ carries the full timestamp, while HCSJ and ZXSJ take only the eight-digit
                ' date, yyyyMMdd.
                .GXSJ = Now.ToString("yyyyMMddHHmmss")
                .SSJWQDM = "CJ44060650000001"
                .XXLRFS = "1"
                .JZFS = "3"
                .ZJQFRQ = "20170101"
                .ZJJZRQ = "20280101"
                .HCSJ = Now.ToString("yyyyMMdd")
                .ZXSJ = Now.ToString("yyyyMMdd")
            End With
        Next


        Dim postDataStr As String = ToJSON(Ist)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If srvResult Is Nothing Then
                    MsgboxErr("添加人员失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("添加人员指令成功！")

                    Dim StrBuilder As New StringBuilder
                    StrBuilder.AppendLine(result)
                    ' Peoples is replaced by an array with one slot per sent record. It is filled
                    ' below from the front with the accepted ones, and set to Nothing if none were
                    ' accepted.
                    ReDim Peoples(Ist.Length - 1)

                    Dim curIndex As Integer = 0
                    Dim arrregIndex As Integer = 0
                    For Each Ist2 In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist2.code, Ist2.msg, Ist2.systemid))
                        If Ist2.code = "1" Then
                            Peoples(curIndex) = New PeopleDetial
                            With Peoples(curIndex)
                                .CopyByBase(Ist(arrregIndex))
                                .SYSTEMID = Ist2.systemid
                            End With
                            curIndex = curIndex + 1
                        End If
                        arrregIndex = arrregIndex + 1
                    Next
                    If curIndex = 0 Then
                        Erase Peoples
                        Peoples = Nothing
                    End If
                    TxtLog.Text = StrBuilder.ToString
                Else
                    MsgboxErr("添加人员失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Holds the accepted people, packed from index 0 with Nothing after the last one. It is
    ''' Nothing when there are none.
    ''' </summary>
    Dim Peoples() As PeopleDetial

    ''' <summary>
    ''' Changes XM on each stored person and posts the whole Peoples array to people/update.json.
    ''' The response codes are only written to the log.
    ''' </summary>
    Private Sub butEditPeople_Click(sender As Object, e As EventArgs) Handles butEditPeople.Click
        Dim url As String = mWebURL & "people/update.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If
        If Peoples Is Nothing Then
            MsgboxTip("请先添加人员！")
            Return
        End If

        For i = 0 To Peoples.Length - 1
            If Peoples(i) Is Nothing Then
                Exit For
            End If
            ' Only XM is changed. GXSJ and every other field are sent exactly as stored when the
            ' add succeeded.
            Peoples(i).XM = "陈小明"
        Next

        Dim postDataStr As String = ToJSON(Peoples)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If srvResult Is Nothing Then
                    MsgboxErr("修改人员失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("修改人员指令成功！")

                    Dim StrBuilder As New StringBuilder
                    StrBuilder.AppendLine(result)
                    For Each Ist In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist.code, Ist.msg, Ist.systemid))
                    Next
                    TxtLog.Text = StrBuilder.ToString()
                Else
                    MsgboxErr("修改人员失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the stored people into PeopleMini entries, posts them to people/cancel.json, and drops
    ''' Peoples after an HTTP 200.
    ''' </summary>
    Private Sub butDeletePeople_Click(sender As Object, e As EventArgs) Handles butDeletePeople.Click
        Dim url As String = mWebURL & "people/cancel.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If
        If Peoples Is Nothing Then
            MsgboxTip("请先添加人员！")
            Return
        End If

        Dim PeopleMinis(Peoples.Length - 1) As PeopleMini
        Dim regIndex As Integer = 0
        For i = 0 To Peoples.Length - 1
            If Peoples(i) Is Nothing Then
                Exit For
            End If
            PeopleMinis(i) = New PeopleMini
            PeopleMinis(i).CopyByDetial(Peoples(i))
            regIndex = regIndex + 1
        Next
        ' Trims the array to the people that were actually copied. With two accepted entries,
        ' regIndex is 2 and the array keeps both.
        ReDim Preserve PeopleMinis(regIndex - 1)


        Dim postDataStr As String = ToJSON(PeopleMinis)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If srvResult Is Nothing Then
                    MsgboxErr("删除人员失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("删除人员指令成功！")

                    Dim StrBuilder As New StringBuilder
                    StrBuilder.AppendLine(result)
                    For Each Ist In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist.code, Ist.msg, Ist.systemid))
                    Next
                    ' Peoples is cleared on any HTTP 200, whatever the per-entry codes say, just
                    ' as in the house and card delete handlers.
                    Erase Peoples
                    Peoples = Nothing
                    TxtLog.Text = StrBuilder.ToString()
                Else
                    MsgboxErr("删除人员失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try
    End Sub
#End Region

#Region "新增，修改，删除门卡"

    ''' <summary>
    ''' Sends two sample Card records to card/add.json. Accepted entries are kept in Cards with
    ''' their systemid, matched to the sent records by position.
    ''' </summary>
    Private Sub butAddCard_Click(sender As Object, e As EventArgs) Handles butAddCard.Click
        Dim url As String = mWebURL & "card/add.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If

        Dim Ist(1) As Card
        For i = 0 To 1
            Ist(i) = New Card
            With Ist(i)
                .CJID = "CardCode000" & i
                .FWBM = "GDSDBJ000001"
                .RYBH = "3393268695"
                .XM = vbTab & "赵强"
                .GMSFHM = "000000198501015678"
                ' KH appends the index, so the two cards get "987654320" and "987654321"; CJID
                ' varies the same way.
                .KH = "98765432" & i
                .MMC = "一楼大门"
                .YXQKS = "20170101122500"
                .YXQJS = "20201231000000"
            End With
        Next


        Dim postDataStr As String = ToJSON(Ist)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If srvResult Is Nothing Then
                    MsgboxErr("添加卡片失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("添加卡片指令成功！")

                    Dim StrBuilder As New StringBuilder
                    StrBuilder.AppendLine(result)
                    ' Cards is replaced by an array with one slot per sent record, filled from the
                    ' front with accepted entries only.
                    ReDim Cards(Ist.Length - 1)


                    Dim curIndex As Integer = 0
                    Dim arrregIndex As Integer = 0
                    For Each Ist2 In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist2.code, Ist2.msg, Ist2.systemid))
                        If Ist2.code = "1" Then
                            Cards(curIndex) = New CardDetial
                            With Cards(curIndex)
                                .CopyByBase(Ist(arrregIndex))
                                .SYSTEMID = Ist2.systemid
                            End With
                            curIndex = curIndex + 1
                        End If
                        arrregIndex = arrregIndex + 1
                    Next
                    ' When no card was accepted, Cards becomes Nothing, so edit and delete ask for
                    ' an add first.
                    If curIndex = 0 Then
                        Erase Cards
                        Cards = Nothing
                    End If
                    TxtLog.Text = StrBuilder.ToString
                Else
                    MsgboxErr("添加卡片失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Holds the accepted cards, packed from index 0. It is Nothing when there are none.
    ''' </summary>
    Dim Cards() As CardDetial

    ''' <summary>
    ''' Changes XM on each stored card and posts the whole Cards array to card/update.json. The
    ''' response codes are only logged.
    ''' </summary>
    Private Sub butEditCard_Click(sender As Object, e As EventArgs) Handles butEditCard.Click

        Dim url As String = mWebURL & "card/update.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If
        If Cards Is Nothing Then
            MsgboxTip("请先添加卡片！")
            Return
        End If

        For i = 0 To Cards.Length - 1
            If Cards(i) Is Nothing Then
                Exit For
            End If
            ' Only XM is changed; the validity fields YXQKS and YXQJS keep their values from the
            ' add.
            Cards(i).XM = "陈小明"
        Next

        Dim postDataStr As String = ToJSON(Cards)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If srvResult Is Nothing Then
                    MsgboxErr("修改卡片失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("修改卡片指令成功！")

                    Dim StrBuilder As New StringBuilder
                    StrBuilder.AppendLine(result)
                    For Each Ist In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist.code, Ist.msg, Ist.systemid))
                    Next
                    TxtLog.Text = StrBuilder.ToString()
                Else
                    MsgboxErr("修改卡片失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Turns the stored cards into CardMini entries, posts them to card/cancel.json, and drops
    ''' Cards after an HTTP 200.
    ''' </summary>
    Private Sub butDeleteCard_Click(sender As Object, e As EventArgs) Handles butDeleteCard.Click

        Dim url As String = mWebURL & "card/cancel.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If
        If Cards Is Nothing Then
            MsgboxTip("请先添加卡片！")
            Return
        End If

        Dim CardMinis(Cards.Length - 1) As CardMini
        Dim regIndex As Integer = 0
        For i = 0 To Cards.Length - 1
            If Cards(i) Is Nothing Then
                Exit For
            End If
            CardMinis(i) = New CardMini
            CardMinis(i).CopyByDetial(Cards(i))
            regIndex = regIndex + 1
        Next
        ' Trims the array to the cards that were copied before the first Nothing.
        ReDim Preserve CardMinis(regIndex - 1)


        Dim postDataStr As String = ToJSON(CardMinis)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If srvResult Is Nothing Then
                    MsgboxErr("删除卡片失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("删除卡片指令成功！")

                    Dim StrBuilder As New StringBuilder
                    StrBuilder.AppendLine(result)
                    For Each Ist In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist.code, Ist.msg, Ist.systemid))
                    Next
                    ' Cards is cleared whenever the HTTP status is OK, even if some entries came
                    ' back with a code other than "1".
                    Erase Cards
                    Cards = Nothing
                    TxtLog.Text = StrBuilder.ToString()
                Else
                    MsgboxErr("删除卡片失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try
    End Sub
#End Region

#Region "新增刷卡记录"
    ''' <summary>
    ''' Posts two sample swipe records to record/add.json. Then, for every record the server
    ''' accepted, it uploads a photo through UploadImage, using the systemid the server returned.
    ''' </summary>
    Private Sub butCardRecord_Click(sender As Object, e As EventArgs) Handles butCardRecord.Click
        Dim url As String = mWebURL & "record/add.json"

        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If

        Dim Ist(1) As CardRecord
        For i = 0 To 1
            Ist(i) = New CardRecord
            With Ist(i)
                .CJID = "CardRecordCode000" & i
                .FWBM = "GDSDBJ000001"
                .RYBH = "3393268695"
                .XM = vbTab & "赵强"
                .GMSFHM = "000000198501015678"
                .KH = "98765432" & i
                .MMC = "一楼大门"
                .MSCZLX = "0"
                .CRLX = "1"
                .CRSJ = "20170731093100"
                .SFYTP = "1"
            End With
        Next


        Dim postDataStr As String = ToJSON(Ist)

        Try
            Dim par As New Dictionary(Of String, String)(1)
            par.Add("datas", postDataStr)
            Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, Encoding.UTF8, mLoginCookies)
                Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))
                Dim srvResult As ServerResult = Nothing
                If Len(result) > 0 Then
                    TxtLog.Text = result
                    srvResult = FromJson(Of ServerResult)(result)
                    srvResult.CreateResultCodes()
                End If
                If srvResult Is Nothing Then
                    MsgboxErr("添加刷卡记录失败！")
                    Return
                End If
                If Response.StatusCode = HttpStatusCode.OK Then
                    MsgboxTip("添加刷卡记录指令成功！")

                    Dim StrBuilder As New StringBuilder
                    ' A header line goes before the raw body, so the log shows which call produced
                    ' it; the other handlers log the body alone.
                    StrBuilder.AppendLine("添加刷卡记录指令")
                    StrBuilder.AppendLine(result)

                    ' Has one slot per sent record. Only accepted systemids are stored, packed
                    ' from the front.
                    Dim regSystemIDs(Ist.Length - 1) As String

                    Dim curIndex As Integer = 0
                    ' Unlike the add handlers, this loop keeps only the systemid and not the
                    ' record, so it needs no second index. For example, codes ["1","1"] fill both
                    ' slots and lead to two uploads.
                    For Each Ist2 In srvResult.resultCodes
                        StrBuilder.AppendLine(String.Format("code = {0}，msg={1}，systemid={2}", Ist2.code, Ist2.msg, Ist2.systemid))
                        If Ist2.code = "1" Then

                            regSystemIDs(curIndex) = Ist2.systemid
                            curIndex = curIndex + 1
                        End If
                    Next
                    ' If nothing was accepted, the array becomes Nothing and no upload is
                    ' attempted.
                    If curIndex = 0 Then
                        Erase regSystemIDs
                        regSystemIDs = Nothing
                    End If
                    TxtLog.Text = StrBuilder.ToString

                    '执行上传图片函数
                    If regSystemIDs IsNot Nothing Then
                        ' Runs after the log text is set. Each upload then overwrites TxtLog, so
                        ' the swipe-record reply stays visible only until the first photo response
                        ' arrives.
                        UploadImage(regSystemIDs)
                    End If


                Else
                    MsgboxErr("添加刷卡记录失败！原因：" & CInt(Response.StatusCode))
                End If
            End Using
        Catch ex As Exception
            MsgboxErr("连接发生异常！原因：" & ex.ToString)
        End Try


    End Sub
#End Region

#Region "上传照片"

    ''' <summary>
    ''' Posts one multipart request to record/addPic.json for each systemid given. Each request
    ''' carries a "systemid" field and a JPEG in the file field "pic". Only the last response body
    ''' stays in TxtLog.
    ''' </summary>
    Private Sub UploadImage(CardRecordSystemIDs() As String)


        Dim url As String = mWebURL & "record/addPic.json"
        For Each SystemID In CardRecordSystemIDs
            ' Each systemid has its own Try. A failed upload shows an error box, and the loop then
            ' goes on to the next id.
            Try
                Dim par As New Dictionary(Of String, String)(1)
                par.Add("systemid", SystemID)

                Dim filesItems As Dictionary(Of String, FileItem) = New Dictionary(Of String, FileItem)(1)


                ' The relative file name is resolved against the process's current directory. The
                ' file is read again for each id, and if it is missing, every upload fails in this
                ' Try.
                Dim bb() As Byte = IO.File.ReadAllBytes("095154_214.jpg")

                ' The part is always sent with the file name "pic.jpg" and the content type
                ' image/jpeg, whatever file was read.
                filesItems.Add("pic", New FileItem("pic.jpg", bb, "image/jpeg"))

                ' This overload takes the file dictionary as an extra argument. It sends the
                ' systemid field and the picture in the same request, together with the login
                ' cookies.
                Using Response = HttpWebResponseUtility.CreatePostHttpResponse(url, 15000, String.Empty, par, filesItems, Encoding.UTF8, mLoginCookies)
                    Dim result As String = HttpWebResponseUtility.GetResponseAsString(Response, HttpWebResponseUtility.GetResponseEncoding(Response))

                    ' Each response replaces the previous text instead of being appended.
                    TxtLog.Text = result

                End Using
            Catch ex As Exception
                MsgboxErr("连接发生异常！原因：" & ex.ToString)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Uploads the photo for one fixed systemid without sending a swipe record first; only the
    ''' login check is required.
    ''' </summary>
    Private Sub ButUploadImage_Click(sender As Object, e As EventArgs) Handles ButUploadImage.Click
        If mLoginCookies Is Nothing Then
            MsgboxTip("请先登录！")
            Return
        End If
        Dim systemIds As String() = {"22db2a4d-ab88-4a84-89c7-be6a5872752d"}
        UploadImage(systemIds)
    End Sub

#End Region
End Class
