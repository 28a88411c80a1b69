' 002's jobs share ModMain's settings file and SqlServer's and DBFactory's connection: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Covers three of 002's jobs: keeping the database settings, logging in to the database, and
''' uploading. Each test points ModMain's shared settings file at a path of its own.
''' </summary>
Public Class UploaderTests

    ''' <summary>
    ''' This only builds a file name. The GUID keeps one test's settings apart from another's, and
    ''' each caller deletes the file in its Finally.
    ''' </summary>
    Private Shared Function NewSettingFile() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "002-setting-" & Guid.NewGuid().ToString("N") & ".xml")
    End Function

    ''' <summary>
    ''' Puts a DBDetial's five fields in a fixed order, with CheckType as text, so one Assert.Equal
    ''' can compare them all.
    ''' </summary>
    Private Shared Function Fields(d As DBDetial) As String()
        Return {CStr(d.CheckType), d.ServerIP, d.DBName, d.User, d.Password}
    End Function

    <Fact>
    Public Sub StartSettingsKeepDBDetialInSettingXml()
        ModMain.gXMLSettingFile = NewSettingFile()
        Try
            ' For a settings file not yet written, the test expects these defaults: check type 1,
            ' server (local), database Card3500, user sa and password 123.
            Assert.Equal({"1", "(local)", "Card3500", "sa", "123"}, Fields(ModMain.GetDBDetialBySetting()))
            ModMain.gDBDetial = New DBDetial With {.CheckType = 2, .ServerIP = "127.0.0.1,1500", .DBName = "Card3500", .User = "Admin", .Password = "pw"}
            ModMain.SaveDBDetialBySetting()
            Assert.Equal({"2", "127.0.0.1,1500", "Card3500", "Admin", "pw"}, Fields(ModMain.GetDBDetialBySetting()))
            ModMain.SaveXMLSettring("DBDetial", "not Base64")
            ' When the DBDetial setting is overwritten with text that is not Base64, the read must
            ' fall back to the same defaults instead of throwing.
            Assert.Equal({"1", "(local)", "Card3500", "sa", "123"}, Fields(ModMain.GetDBDetialBySetting()))
        Finally
            ' File.Delete does nothing when the file is missing, so this cleanup still works if
            ' the test stopped before anything was written.
            IO.File.Delete(ModMain.gXMLSettingFile)
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionOpensTheDatabaseTheLoginReadsAndRefusesAWrongPassword()
        Using s = SqlStandIn.Start()
            Using db As New SqlServer
                Assert.True(db.Connection(DBLogMode.OnSQLServer, s.User, s.Password, "Card3500", s.Server))
                Assert.Equal(0, db.GetErrCode())
            End Using
            ' As ModMain.Main joins them, the login's BLL reads the administrator from that database.
            DBFactory.connectionString = SqlServer.connectionString
            Using bll As New BLL
                Dim admin = bll.GetAdminUserDetial()
                Assert.Equal({"admin", "1234"}, {admin.UserName.Trim(), admin.UserPassword.Trim()})
            End Using
            Dim texts = MessageBoxes.Answer(
                Sub()
                    Using db As New SqlServer
                        Assert.False(db.Connection(DBLogMode.OnSQLServer, s.User, "wrong", "Card3500", s.Server))
                    End Using
                End Sub)
            ' Single throws on zero texts or on several, so a wrong password must raise exactly
            ' one text, and that text must be the connection error.
            Assert.StartsWith("连接数据库发生错误：", texts.Single())
            Using db As New SqlServer
                Assert.False(db.Connection(DBLogMode.OnSQLServer, s.User, s.Password, "NoSuchDatabase", s.Server))
                ' A database that does not exist also fails, but the test expects error code 1
                ' here instead of 0.
                Assert.Equal(1, db.GetErrCode())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UploadPostsToTheSettingsAddressAndShowsEachItemsReply()
        Using w = WebStandIn.Start()
            ModMain.gXMLSettingFile = NewSettingFile()
            ModMain.SaveXMLSettring("WebURL", w.BaseUrl & "002/")
            Try
                Using f As New FrmUploadTest
                    f.Show()
                    f.ButPOSTPeople.PerformClick()
                    Assert.Contains("{""InfoID"":""11000019900101001"",""ReturnCode"":""1"",""ReturnMsg"":""成功""}", f.TxtLog.Text)
                    ' Group members whose group was never uploaded are refused, item by item.
                    f.ButPOSTPeopleGroup.PerformClick()
                    Assert.Contains("{""InfoID"":""1"",""ReturnCode"":""0"",""ReturnMsg"":""班组不存在：班组001""}", f.TxtLog.Text)
                End Using
                ' A photo goes as FileToBase64 gives it (URL-encoded once) and arrives as the image.
                Dim jpeg As New IO.MemoryStream
                ' An 8×8 bitmap saved as JPEG gives real image bytes to send.
                Using b As New Drawing.Bitmap(8, 8)
                    b.Save(jpeg, Drawing.Imaging.ImageFormat.Jpeg)
                End Using
                Dim photo As New POSTPeopleFile With {.Account = "YOUR_ACCOUNT", .Password = "YOUR_PASSWORD", .param = {
                    New POSTPeopleFileDetial With {.UserIdendity = "11000019900101001", .FileType = "SMZ100", .FileContent = ModMain.FileToBase64(jpeg.ToArray()), .InfoID = "1"}}}
                Dim reply = UploadUtility.POSTData("UserInfo/UserInfoFile.asmx/UserInfoFileCode", New Dictionary(Of String, String) From {{"Json", ModMain.ToJSON(photo)}})
                ' Single requires the reply to hold exactly one item, matching the one photo sent
                ' with InfoID 1.
                Assert.Equal({"1", "1", "成功"}, {reply.Result.Single().InfoID, reply.Result.Single().ReturnCode, reply.Result.Single().ReturnMsg})
                ' A reply that is not the service's XML gives Nothing.
                UploadUtility.URL = w.BaseUrl
                ' With the root as URL, "none" is requested as /none. That is five characters, so
                ' it matches no part prefix and is answered with a plain-text 404.
                Assert.Null(UploadUtility.POSTData("none", New Dictionary(Of String, String) From {{"Json", "{}"}}))
            Finally
                IO.File.Delete(ModMain.gXMLSettingFile)
            End Try
        End Using
    End Sub

End Class
