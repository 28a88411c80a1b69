' A test form for building signed parameter sets, posting them to upload endpoints and writing
' each request and response into TxtLog. Each button handler creates a new SortedDictionary, fills
' the common fields with SetWebPar, may overwrite "body", and calls CreateSignature last before
' passing the dictionary to UploadUtility.POSTData. The order matters because the signature is
' computed over every key and value present at that moment. The Load handler sets the shared
' UploadUtility.URL prefix that every POSTData call builds on.
Imports ClownFish
Imports System.Text
Imports System.Security.Cryptography
Imports DataTool
Public Class FrmUploadTest
    ''' <summary>
    ''' Serializes each element of oRs.result on its own line and returns an empty string for
    ''' Nothing.
    ''' </summary>
    Private Function ResultToText(ByVal oRs As ServerResult) As String
        If oRs Is Nothing Then
            Return String.Empty
        End If
        Dim sw As New StringBuilder(1000)
        For Each Bd As Char In oRs.result
            sw.AppendLine(ToJSON(Bd))
        Next
        Return sw.ToString
    End Function
    Private Sub FrmUploadTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Reads the endpoint prefix from settings and falls back to the built-in address when the
        ' setting is missing or empty.
        UploadUtility.URL = GetXMLSettring("WebURL")
        If String.IsNullOrEmpty(UploadUtility.URL) Then UploadUtility.URL = "http://203.0.113.10:9101/"
    End Sub
    Private Sub MsgboxTip(sTip As String)
        MsgBox(sTip, MsgBoxStyle.Information, "提示")
    End Sub
    Private Sub MsgboxErr(sTip As String)
        MsgBox(sTip, MsgBoxStyle.Critical, "错误")
    End Sub
    Private Sub AddLog(sTxt As String)
        ' Rewrites the whole Text each time and puts a line break before and after the entry.
        TxtLog.Text = TxtLog.Text & vbCrLf & sTxt & vbCrLf
    End Sub
    Private Sub LogClear()
        TxtLog.Text = String.Empty
    End Sub
    ''' <summary>
    '''无论传递什么参数都需要有个key 
    '''得自己签名
    '''Key 和签名不传递，需要自己生成
    ''' </summary>
    ''' <param name="par"></param>
    ''' <remarks></remarks>
    Private Sub SetWebPar(par As SortedDictionary(Of String, String))
        ' Uses Add, so the dictionary must not already hold these keys or an ArgumentException is
        ' thrown; callers always pass a fresh one. The "{}" body marks "no body", which POSTData
        ' turns into an empty string. Handlers replace it through the indexer.
        par.Add("api_key", "YOUR-API-KEY")
        par.Add("api_version", "1.0")
        par.Add("timestamp", Now.ToDateTimeStr)
        par.Add("body", "{}")
    End Sub
    ''' <summary>
    '''生成签名
    ''' </summary>
    ''' <param name="par"></param>
    ''' <remarks></remarks>
    Private Sub CreateSignature(par As IDictionary(Of String, String))
        ' Builds api_key, then every key and value in the dictionary's enumeration order, then
        ' api_key again, and hashes that string as UTF-8 with MD5. For example, with api_key=K,
        ' api_version=1.0, body={} and timestamp=T, the input is "K" + "api_keyK" +
        ' "api_version1.0" + "body{}" + "timestampT" + "K".
        Dim sw As New StringBuilder(1000)
        sw.Clear()
        sw.Append(par("api_key"))
        For Each k As String In par.Keys
            sw.Append(k)
            sw.Append(par(k))
        Next
        sw.Append(par("api_key"))
        Dim s As String = sw.ToString
        s = MD5.Create.ComputeHash(Encoding.UTF8.GetBytes(s)).ToHex
        ' "signature" is added only after hashing, so it is not part of its own input. A second
        ' call on the same dictionary would hash the old signature and then throw on Add.
        par.Add("signature", s)

    End Sub
    Private Sub ButCheckWebMD5_Click(sender As Object, e As EventArgs) Handles ButCheckWebMD5.Click
        Dim par As New SortedDictionary(Of String, String)
        SetWebPar(par)
        CreateSignature(par)
        LogClear()
        ' The body is still "{}", so the request goes out with an empty body and a 15 second
        ' timeout.
        Dim s As String = UploadUtility.POSTData("UploadSmz/GetSmzUploadState", par, 15000)
        AddLog(s)
    End Sub

    Private Sub ButGetBaseDataTable_Click(sender As Object, e As EventArgs) Handles ButGetBaseDataTable.Click
        Dim par As New SortedDictionary(Of String, String)
        SetWebPar(par)
        ' The body is replaced before signing; changing it after CreateSignature would leave the
        ' signature stale.
        par("body") = "{""type"":""1""}"
        CreateSignature(par)
        LogClear()
        Dim s As String = UploadUtility.POSTData("UploadSmz/GetBaseDataDictionary", par, 15000)
        AddLog(s)
        Try
            ' s is Nothing when POSTData fails, and the Catch also covers malformed JSON, so both
            ' cases log the same message.
            Dim rs As ServerResult_BaseData = FromJson(Of ServerResult_BaseData)(s)
            If rs Is Nothing Then
                AddLog("无法解析返回值")
            Else
                For Each bd As BaseData In rs.result_data
                    AddLog($"{bd.orders} -- {bd.value}")
                Next
            End If
        Catch ex As Exception
            AddLog("无法解析返回值")
        End Try
    End Sub
    ''' <summary>
    '''上传人员信息
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ButUploadPeople_Click(sender As Object, e As EventArgs) Handles ButUploadPeople.Click
        Dim par As New SortedDictionary(Of String, String)
        SetWebPar(par)
        Dim oP As WebPeople
        ' project_id repeats the api_key value so that the body and the signed parameters agree.
        oP = New WebPeople With {
            .guid = "dadaf990-791f-450c-adda-cdf7920c4c93",
            .project_id = par("api_key"),
            .id_code = "110000200001010011",
            .emp_name = "张三",
            .emp_phone = "13800000000",
            .emp_nativeplace = "某省某市某区xx街1号",
            .emp_nation = "汉族",
            .pass_period = "2017-10-30 17:46:19",
            .emp_company = "示例建设有限公司",
            .team_name = "泥水工",
            .worker_category = "1",
            .worker_type_id = "3",
            .contract_status = "0",
            .id_agency = "吉林市公安局",
            .id_validdate = "2013.07.01-2023.07.01",
            .contract_guid = Guid.NewGuid().ToString("D"),
            .contract_no = "20171030174619001",
            .contract_date = "2017-10-30 17:46:19",
            .contract_expire = "2027-10-30 17:46:19"
        }
        Dim s As String = ToJSON(oP)
        AddLog(s)
        ' The serialized string is stored once and signed as is, so the body sent is exactly the
        ' text that was hashed.
        par("body") = s
        CreateSignature(par)
        s = UploadUtility.POSTData("UploadSmz/UploadWorkerInfo", par, 30000)
        AddLog(s)
    End Sub
    ''' <summary>
    '''上传刷卡记录
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub butUploadWorkRecord_Click(sender As Object, e As EventArgs) Handles butUploadWorkRecord.Click
        Dim par As New SortedDictionary(Of String, String)
        SetWebPar(par)
        Dim oP As WebWorkRecord
        oP = New WebWorkRecord With {
            .project_id = par("api_key"),
            .device_id = "FC-8910A00000001",
            .passedlog_list = New List(Of WebWorkRecord_Detail)(10)
        }
        ' Produces ten detail records for the same person, one minute apart, starting from a fixed
        ' time.
        Dim nTime As New Date(2017, 8, 5, 16, 33, 25)
        For i As Integer = 0 To 9
            Dim [oR] As New WebWorkRecord_Detail With {
                .person_id = "110000200001010011",
                .passed_time = nTime.ToDateTimeStr,
                .direction = 1,
                .way = 2
            }
            nTime = nTime.AddMinutes(1)
            oP.passedlog_list.Add([oR])
        Next
        Dim s As String = ToJSON(oP)
        AddLog(s)
        par("body") = s
        CreateSignature(par)
        s = UploadUtility.POSTData("UploadSmz/UploadAttendance", par, 30000)
        AddLog(s)
    End Sub
End Class
