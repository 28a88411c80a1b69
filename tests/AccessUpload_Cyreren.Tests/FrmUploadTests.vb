' FrmUpload's jobs share ModMain's settings file and the working directory's photo: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FrmUploadTests : Implements IDisposable

    Private ReadOnly mWeb As WebStandIn = WebStandIn.Start()
    Private ReadOnly mForm As FrmUpload

    Public Sub New()
        ' The GUID in the name keeps each instance's settings file apart.
        ModMain.gXMLSettingFile = IO.Path.Combine(IO.Path.GetTempPath(), "003-setting-" & Guid.NewGuid().ToString("N") & ".xml")
        ModMain.SaveXMLSettring("WebURL", mWeb.BaseUrl & "003/")
        Try
            mForm = New FrmUpload
        Catch
            mWeb.Dispose()
            Throw
        End Try
        mForm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mForm.Dispose()
        mWeb.Dispose()
        IO.File.Delete(ModMain.gXMLSettingFile)
    End Sub

    Private Shared Function Click(b As Button) As String()
        ' ToArray turns the texts that MessageBoxes.Answer returns for the click into an array
        ' that Assert.Equal can compare with the expected messages.
        Return MessageBoxes.Answer(Sub() b.PerformClick()).ToArray()
    End Function

    ''' <summary>The systemid of each "code = …" line FrmUpload shows whose msg is msg.</summary>
    Private Function Shown(msg As String) As String()
        ' This matches log text such as "code = 1，msg=新增成功，systemid=<id>" and returns the ids in
        ' order. The \S+ stops at the first whitespace.
        Return Text.RegularExpressions.Regex.Matches(mForm.TxtLog.Text, "code = 1，msg=" & msg & "，systemid=(\S+)").
            Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub CallsBeforeTheLoginAreRefused()
        Assert.Equal({"请先登录！"}, Click(mForm.ButAddHouse))
        Assert.Equal({"请先登录！"}, Click(mForm.ButUploadImage))
        Assert.DoesNotContain("/003/", mWeb.Received())
    End Sub

    <Fact>
    Public Sub LoginThenAddUpdateAndCancelHousesByTheIssuedSystemIds()
        Assert.Equal({"登录成功"}, Click(mForm.ButLogin))
        Assert.Equal({"已登录，请勿重复登录！"}, Click(mForm.ButLogin))
        Assert.Equal({"添加房屋指令成功！"}, Click(mForm.ButAddHouse))
        Dim ids = Shown("新增成功")
        ' The form sent two houses, and Api003's add issues a fresh systemid for each item it
        ' receives, which gives two ids.
        Assert.Equal(2, ids.Length)
        Assert.Equal({"修改房屋指令成功！"}, Click(mForm.ButEditHouse))
        ' Api003 accepts update and cancel only for ids its add issued and that are still held, so
        ' the same ids must come back in the same order.
        Assert.Equal(ids, Shown("修改成功"))
        Assert.Equal({"删除房屋指令成功！"}, Click(mForm.ButDeleteHouse))
        Assert.Equal(ids, Shown("注销成功"))
        ' Once every house is cancelled, the test expects the form to ask for a house first
        ' instead of calling the service.
        Assert.Equal({"请先添加房屋！"}, Click(mForm.ButEditHouse))
    End Sub

    <Fact>
    Public Sub SwipeRecordsSendThePhotoAsMultipartForEachIssuedSystemId()
        Dim photo = IO.Path.Combine(Environment.CurrentDirectory, "095154_214.jpg")
        Using b As New Drawing.Bitmap(16, 16)
            b.Save(photo, Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Try
            Assert.Equal({"登录成功"}, Click(mForm.ButLogin))
            ' Api003 answers each photo with its byte count, so seeing the file's length shows the
            ' multipart upload arrived whole.
            Assert.Equal({"添加刷卡记录指令成功！"}, Click(mForm.butCardRecord))
            ' Each photo reply replaces the log: the last record's reply is shown.
            Assert.Contains("照片已收到：" & New IO.FileInfo(photo).Length & "字节", mForm.TxtLog.Text)
        Finally
            IO.File.Delete(photo)
        End Try
    End Sub

End Class
