' Builds sample batches for a remote upload service and shows what was sent and what came back.
' Each button handler fills a request header through the chain setWork → SetSGXKNum → setAccount,
' fills a list of detail rows, serializes the request to JSON under the single form key "Json",
' and posts it to an endpoint path relative to UploadUtility.URL. The Load handler sets that URL,
' so it must run before any button posts. The log box is cleared on each click, so it shows only
' the latest exchange.
Imports DataTool
Imports DataTool.DateExtensions
Imports ClownFish.Base

Public Class FrmUploadTest

    '添加账号信息
    Private Sub setAccount(ByVal opost As POSTJosnBase)

        ' Every request class derives from POSTJosnBase, so every handler reaches this method,
        ' either directly or through SetSGXKNum.
        opost.Account = "YOUR_ACCOUNT"
        opost.Password = "YOUR_PASSWORD"

    End Sub
    '添加施工许可证
    Private Sub SetSGXKNum(ByVal oPost As POSTJsonSGXKNum)

        oPost.SGXKNum = "gz123456"
        ' Calls setAccount after setting the permit number, so any object passed here gets both
        ' header levels filled.
        setAccount(oPost)

    End Sub
    '设置施工单位信息
    Private Sub setWork(ByVal opost As POSTJsonWorkBase)
        opost.DanWeiName = "示范科技有限公司"
        Opost.SocialCreditCode = "910000000000000000"
        opost.SGType = "3"
        ' One call fills every inherited header field: company fields here, the permit number in
        ' SetSGXKNum, then the credentials in setAccount.
        SetSGXKNum(opost)

    End Sub

    Private Sub ButPOSTPeople_Click(sender As Object, e As EventArgs) Handles ButPOSTPeople.Click
        Dim dicPost As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim oPost As New POSTPeople
        setAccount(oPost)

        Dim Olist As New List(Of POSTPeopleDetial)
        ' The loop runs once, so the batch holds a single person. Widen the upper bound to send
        ' more.
        For i As Integer = 1 To 1
            Dim ODetial As New POSTPeopleDetial
            ' i.ToString("000") pads the counter to three digits: i = 7 gives "007", so names,
            ' identity numbers and phones stay unique per row.
            ODetial.UserName = "人名：" + i.ToString("000")
            ODetial.UserIdendity = "11000019900101" + i.ToString("000")
            ODetial.Sex = "0"
            ODetial.JZName = ""
            ODetial.JYSP = "本科"
            ODetial.HYZK = "02"
            ODetial.HJAddress = "厦门"
            ODetial.Adress = "工地"
            ODetial.AdressPhone = "13800138" + i.ToString("000")
            ODetial.MingZu = "汉族"
            Olist.Add(ODetial)
        Next

        ' Clearing happens after the rows are built but before the sent content is logged, so the
        ' box starts with this click's request.
        LogClear()


        oPost.param = Olist.ToArray
        ' The whole request, with header fields and the param array, travels as one JSON string in
        ' one form field.
        dicPost.Add("Json", ToJSON(oPost))
        AddLog("发送内容：" + vbCrLf + dicPost("Json"))


        ' The path is appended to UploadUtility.URL. The third argument is 15000 here and 30000
        ' for the file upload.
        Dim osr As ServerResult = UploadUtility.POSTData("UserInfo/UserInfo.asmx/UserInfoCode", dicPost, 15000)
        ' ResultJSON is read from UploadUtility after the call returns, and the parsed result
        ' items are logged after it.
        AddLog(UploadUtility.ResultJSON & vbCrLf & ResultToText(osr))

    End Sub
    ''' <summary>
    ''' Serializes each item of the parsed response to its own line. A Nothing response yields an
    ''' empty string, so the log still shows ResultJSON.
    ''' </summary>
    Private Function ResultToText(ByVal oRs As ServerResult) As String
        If oRs Is Nothing Then Return String.Empty
        Dim oSb As New System.Text.StringBuilder(1000)
        For Each oItem In oRs.Result
            oSb.AppendLine(ToJSON(oItem))
        Next
        Return oSb.ToString

    End Function

    Private Sub FrmUploadTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A null or empty setting falls back to the built-in service address.
        UploadUtility.URL = GetXMLSettring("WebURL")
        If String.IsNullOrEmpty(UploadUtility.URL) Then UploadUtility.URL = "http://203.0.113.10:8081/testXMDJGInterface/Pages/SMZ/"
    End Sub
    Private Sub MsgboxTip(ByVal sTip As String)

        MsgBox(sTip, MsgBoxStyle.Information, "提示")

    End Sub
    Private Sub MsgboxErr(ByVal sTip As String)

        MsgBox(sTip, MsgBoxStyle.Critical, "错误")

    End Sub

    Private Sub ButPOSTWorkGroup_Click(sender As Object, e As EventArgs) Handles ButPOSTWorkGroup.Click

        Dim dicPost As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim oPost As New POSTWorkGroup
        setWork(oPost)

        Dim Olist As New List(Of POSTWorkGroupDetial)
        For i As Integer = 1 To 1
            Dim ODetial As New POSTWorkGroupDetial
            ODetial.GroupName = "班组" + i.ToString("000")
            ODetial.RCDate = "2017-04-05"
            ODetial.OrderNum = i.ToString("000")
            ODetial.FuZeRName = "张三"
            ODetial.IDCard = "4564445645465"
            ODetial.Tel = "13800138000"
            ODetial.InfoID = i.ToString
            Olist.Add(ODetial)
        Next
        LogClear()

        oPost.param = Olist.ToArray
        dicPost.Add("Json", ToJSON(oPost))
        AddLog("发送内容：" + vbCrLf + dicPost("Json"))

        Dim osr As ServerResult = UploadUtility.POSTData("Group/PushGroupGo.asmx/PushGroupGoCode", dicPost, 15000)
        AddLog(UploadUtility.ResultJSON & vbCrLf & ResultToText(osr))

    End Sub

    Private Sub AddLog(ByVal sTxt As String)
        ' Appends rather than replaces, wrapping each entry in line breaks so consecutive entries
        ' stay separated.
        TxtLog.Text += vbCrLf & sTxt & vbCrLf

    End Sub
    Private Sub LogClear()
        TxtLog.Text = String.Empty

    End Sub

    Private Sub ButPOSTPeopleGroup_Click(sender As Object, e As EventArgs) Handles ButPOSTPeopleGroup.Click
        Dim dicPost As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim oPost As New POSTPeopleGroup
        setWork(oPost)

        Dim Olist As New List(Of POSTPeopleGroupDetial)
        ' Ten rows, each with a different identity number and group name built from the padded
        ' counter.
        For i As Integer = 1 To 10
            Dim ODetial As New POSTPeopleGroupDetial
            ODetial.UserIdendity = "11000019900101" + i.ToString("000")
            ODetial.GroupName = "班组" + i.ToString("000")
            ' The entry date is the current time, formatted by DateExtensions.ToDateTimeStr.
            ODetial.RCDate = DateExtensions.ToDateTimeStr(Now)
            ODetial.IsLeader = "0"
            ODetial.SFPX = "0"
            ODetial.IsTiGong = "0"
            ODetial.BeiZu = ""
            ODetial.InfoID = i.ToString
            Olist.Add(ODetial)
        Next

        LogClear()


        oPost.param = Olist.ToArray
        dicPost.Add("Json", ToJSON(oPost))
        AddLog("发送内容：" + vbCrLf + dicPost("Json"))

        Dim osr As ServerResult = UploadUtility.POSTData("GroupUser/GroupWorkUser/PushWorkUserGo.asmx/PushWorkUserGoCode", dicPost, 15000)
        AddLog(UploadUtility.ResultJSON & vbCrLf & ResultToText(osr))

    End Sub

    Private Sub ButPOSTCardRecord_Click(sender As Object, e As EventArgs) Handles ButPOSTCardRecord.Click
        Dim dicPost As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim oPost As New POSTCardRecord
        SetSGXKNum(oPost)

        Dim Olist As New List(Of POSTCardRecordDetial)
        For i As Integer = 1 To 10
            Dim ODetial As New POSTCardRecordDetial
            ODetial.UserIdendity = "11000019900101" + i.ToString("000")
            ODetial.ShuaKaTime = DateExtensions.ToDateTimeStr(Now)
            ODetial.ShuaKaStatus = "1"
            ' Every row reads and encodes Record.jpg from the startup folder again, so all ten
            ' rows carry the same picture.
            ODetial.capture = FileToBase64(Application.StartupPath & "\" + "Record.jpg")
            ODetial.RYType = "02"
            ODetial.IsTiGong = "0"
            ODetial.ISExitPic = "1"
            ODetial.InfoID = i.ToString()
            Olist.Add(ODetial)
        Next

        LogClear()


        oPost.param = Olist.ToArray
        dicPost.Add("Json", ToJSON(oPost))
        Dim osr As ServerResult = UploadUtility.POSTData("KaoQin/PushKaoQin.asmx/PushKaoQinCode", dicPost, 15000)
        AddLog(UploadUtility.ResultJSON & vbCrLf & ResultToText(osr))

    End Sub

    Private Sub butUploadPeopleFile_Click(sender As Object, e As EventArgs) Handles butUploadPeopleFile.Click
        Dim dicPost As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim oPost As New POSTPeopleFile
        setAccount(oPost)

        Dim Olist As New List(Of POSTPeopleFileDetial)
        For i As Integer = 1 To 10
            Dim ODetial As New POSTPeopleFileDetial
            ODetial.UserIdendity = "11000019900101" + i.ToString("000")
            ODetial.FileType = "SMZ100" '身份证人像正面
            ' i = 3 gives StartupPath & "\Image\3.jpg", one picture per identity number.
            Dim Ofileaddress As String = Application.StartupPath & String.Format("\Image\{0}.jpg", i)
            ODetial.FileContent = FileToBase64(Ofileaddress)
            ODetial.InfoID = i.ToString
            ' Rows whose encoded content comes back null or empty are dropped, so Olist may hold
            ' fewer than ten rows or none.
            If Not String.IsNullOrEmpty(ODetial.FileContent) Then Olist.Add(ODetial)
        Next

        LogClear()

        '暂时没写成一次上传多个的情况
        oPost.param = New POSTPeopleFileDetial(0) {}
        For Each OPostPeopleFileDetial In Olist
            ' Clearing is required because Dictionary.Add throws on a duplicate key, and "Json" is
            ' added on every pass.
            dicPost.Clear()

            oPost.param(0) = OPostPeopleFileDetial

            dicPost.Add("Json", ToJSON(oPost))

            Dim osr As ServerResult = UploadUtility.POSTData("UserInfo/UserInfoFile.asmx/UserInfoFileCode", dicPost, 30000)
            ' The row's InfoID is prefixed so each logged response can be matched to the file that
            ' produced it.
            AddLog(UploadUtility.ResultJSON & vbCrLf & OPostPeopleFileDetial.InfoID & "--" & ResultToText(osr))

        Next

    End Sub

    Private Sub ButPOSTPeopleDelete_Click(sender As Object, e As EventArgs) Handles ButPOSTPeopleDelete.Click
        Dim dicPost As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim oPost As New POSTPeopleDelete
        SetSGXKNum(oPost)

        Dim Olist As New List(Of POSTPeopleDeleteDetial)
        For i As Integer = 1 To 10
            Dim ODetial As New POSTPeopleDeleteDetial
            ODetial.UserIdendity = "11000019900101" + i.ToString("000")
            ' The exit date is the current time, sent with each identity number to record that
            ' person leaving.
            ODetial.LCDate = DateExtensions.ToDateTimeStr(Now)
            ODetial.InfoID = i.ToString
            Olist.Add(ODetial)
        Next

        LogClear()

        oPost.param = Olist.ToArray
        dicPost.Add("Json", ToJSON(oPost))
        AddLog("发送内容：" + vbCrLf + dicPost("Json"))

        Dim osr As ServerResult = UploadUtility.POSTData("GroupUser/GroupUserOut.asmx/GroupUserOutCode", dicPost, 15000)
        AddLog(UploadUtility.ResultJSON & vbCrLf & ResultToText(osr))

    End Sub

    Private Sub ButPOSTWorkGroupDelete_Click(sender As Object, e As EventArgs) Handles ButPOSTWorkGroupDelete.Click
        Dim dicPost As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim oPost As New POSTWorkGroupDelete
        SetSGXKNum(oPost)

        Dim Olist As New List(Of POSTWorkGroupDeleteDetial)
        For i As Integer = 1 To 10
            Dim ODetial As New POSTWorkGroupDeleteDetial
            ODetial.GroupName = "班组" + i.ToString("000")
            ODetial.LCDate = DateExtensions.ToDateTimeStr(Now)
            ODetial.InfoID = i.ToString
            Olist.Add(ODetial)
        Next

        LogClear()

        oPost.param = Olist.ToArray
        dicPost.Add("Json", ToJSON(oPost))
        AddLog("发送内容：" + vbCrLf + dicPost("Json"))

        Dim osr As ServerResult = UploadUtility.POSTData("Group/PushGroupOut.asmx/PushGroupOutCode", dicPost, 15000)
        AddLog(UploadUtility.ResultJSON & vbCrLf & ResultToText(osr))

    End Sub

End Class
