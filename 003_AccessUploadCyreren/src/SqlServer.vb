Imports System.Data.SqlClient
Imports DataTool

Public Class SqlServer
    Implements IDisposable

#Region "成员"
    ''' <summary>
    ''' Replaced by each Connection call and returned by GetSQLConnect. After Dispose it is Nothing,
    ''' and IsConnection then returns False through its catch.
    ''' </summary>
    Private mSqlCon As SqlConnection = New SqlConnection()

    ''' <summary>
    ''' 被合并成的连接
    ''' </summary>
    ''' <remarks></remarks>
    Private mSQLConnStr As String
    ''' <summary>
    ''' 被合并成的数据库
    ''' </summary>
    ''' <remarks></remarks>
    Private mDatabaseName As String
    ''' <summary>
    ''' 记录错误信息
    ''' </summary>
    ''' <remarks></remarks>
    Private mErr As Integer
    ''' <summary>
    ''' The version CheckDatabase treats as current. Any stored version different from it, and not
    ''' below 42742, goes through DBUpdate_42948.
    ''' </summary>
    Private Const mDBVer As Long = 42948
#End Region

    ''' <summary>
    ''' Shared by every instance and set only after a database opens in the five-argument
    ''' Connection. GetClientDB and CheckDatabase rely on it having been set.
    ''' </summary>
    Public Shared connectionString As String

    ''' <summary>
    ''' The shared constructor runs once, before the class is first used, so ClownFish is configured
    ''' before any DbContext is created here.
    ''' </summary>
    Shared Sub New()
        ConfigClownFish()
    End Sub
    ''' <summary>
    ''' 配置ClownFish
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub ConfigClownFish()
        '设置 ClownFish 默认使用存储过程方式（当没有xxx.xml定义文件时）
        ClownFish.DbHelper.DefaultCommandKind = ClownFish.CommandKind.StoreProcedure

        '自动为实体类变量赋值
        ClownFish.DbContextDefaultSetting.AutoRetrieveOutputValues = True
        'ToList方法扩展预分配的内存大小
        ClownFish.DbContextDefaultSetting.ListResultCapacity = 100

        '注册数据库连接信息
        ClownFish.DbContext.RegisterDbConnectionInfo("SQLServer", "System.Data.SqlClient", "@", "server=(local);database=card3500;uid=sa;password=YOUR_PASSWORD;")

        '启动性能分析工具 ClownFish Profiler
        ClownFish.Profiler.TryStartClownFishProfiler()

        '扫描实体类定义（x.xml），然后编译实体类，建立实体类型与xml的关系
        ClownFish.BuildManager.CompileModelTypesSync(ClownFish.BuildManager.FindModelTypesFromCurrentApplication(Function(t) t.Namespace = "AccessUpload_Cyreren.Model"), True)

        '启动后台线程，根据访问量决定是否自动编译实体类定义文件（x.xml)
        ClownFish.BuildManager.StartAutoCompile(Function() ClownFish.BuildManager.RequestCount > 500)
    End Sub

    Public Shared Function GetClientDB() As ClownFish.DbContext
        '第三个参数 resetSessionWhenOpen 表示打开连接的时候是否要重置连接的会话状态，例如事务隔离级别
        ' True 表示重置，避免了后续重新设置初始值，但有性能浪费。
        ' False 表示不重置，此时，如果业务有设置会话状态的，就要自行设置初始值。
        Return New ClownFish.DbContext("SQLServer", connectionString, False)
    End Function

#Region "基本函数，初始化，回收"
    Public Sub Dispose() Implements IDisposable.Dispose
        If mSqlCon IsNot Nothing Then
            mSqlCon.Dispose()
        End If
        mSqlCon = Nothing
    End Sub

    Public Function GetErrCode() As Integer
        Return mErr
    End Function
#End Region

    ''' <summary>
    ''' 使用已经登录验证的字符串初始化
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Connection() As Boolean
        If String.IsNullOrEmpty(mSQLConnStr) Then
            Return False
        End If
        If String.IsNullOrEmpty(mDatabaseName) Then
            Return False
        End If
        mSqlCon = New SqlConnection(GetConnStr(mDatabaseName))
        Try
            mSqlCon.Open()
            mErr = DBErrCode.CodeNull
            Return True
        Catch ex As SqlException
            ' Every error in the collection is examined. A later match overwrites mErr, and each
            ' unlisted number shows its own message box.
            For i As Integer = 0 To ex.Errors.Count - 1
                Dim err = ex.Errors(i)
                Select Case err.Number
                    Case 53         '服务器不响应
                        If err.State = 0 Then
                            mErr = DBErrCode.DBConnectionErr
                        End If
                    Case 10061      '服务器不存在或拒绝访问
                        mErr = DBErrCode.DBConnectionErr
                    Case 10060      '网络不通或服务器不响应
                        mErr = DBErrCode.DBConnectionErr
                    Case 18470      'sa 用户禁用
                        mErr = DBErrCode.DBSQLUserErr
                    Case Else
                        MsgBox("连接数据库发生错误：" & ex.Message, MsgBoxStyle.OkOnly, "提示")
                End Select
            Next
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 连接数据库，并验证数据库的完整性（ 连接数据库，并显示非连接错误 ）
    ''' </summary>
    ''' <param name="sServerPath">String</param>
    ''' <returns>Boolean</returns>
    Public Function Connection(ByVal lLogMode As DBLogMode, ByVal sUserName As String, ByVal sPassword As String, ByVal sDatabaseName As String, ByVal sServerPath As String) As Boolean
        mErr = DBErrCode.CodeNull
        Try
            '连接数据库
            mSQLConnStr = GetLoginValidate(lLogMode, sUserName, sPassword, sServerPath)
            mDatabaseName = sDatabaseName

            ' Connecting to master first allows the sysdatabases lookup even when the target
            ' database is missing.
            Dim sMasterConn As String = GetConnStr("master")
            Dim bIsFind As Boolean
            Dim sSQL As String = "SELECT name FROM master.dbo.sysdatabases WHERE name=@name;"

            If mSqlCon IsNot Nothing Then
                mSqlCon.Dispose()
            End If
            mSqlCon = New SqlConnection(sMasterConn)
            ' This inner catch only records mErr. The State check below then returns False when
            ' the open failed.
            Try
                mSqlCon.Open()
            Catch ex As SqlException
                For i As Integer = 0 To ex.Errors.Count - 1
                    Dim err = ex.Errors(i)
                    Select Case err.Number
                        Case 53         '服务器不响应
                            If err.State = 0 Then
                                mErr = DBErrCode.DBConnectionErr
                            End If
                        Case 10061      '服务器不存在或拒绝访问
                            mErr = DBErrCode.DBConnectionErr
                        Case 10060      '网络不通或服务器不响应
                            mErr = DBErrCode.DBConnectionErr
                        Case 18470      'sa 用户禁用
                            mErr = DBErrCode.DBSQLUserErr
                        Case Else
                            MsgBox("连接数据库发生错误：" & ex.Message, MsgBoxStyle.OkOnly, "提示")
                    End Select
                Next
            End Try
            bIsFind = False
            If mSqlCon.State = ConnectionState.Open Then
                Dim sqlcmd As SqlCommand = New SqlCommand(sSQL, mSqlCon)
                ' A Nothing database name is sent as an empty string, which matches no row and
                ' ends in DBDatabaseNull.
                sqlcmd.Parameters.AddWithValue("@name", If(sDatabaseName, String.Empty))
                Dim SQLRe As SqlDataReader = sqlcmd.ExecuteReader
                If SQLRe.HasRows = True Then
                    bIsFind = True
                Else
                    bIsFind = False
                End If
                SQLRe.Close()
                ' The master connection is closed before ConnectionString is changed, because a
                ' SqlConnection only accepts a new ConnectionString while closed.
                mSqlCon.Close()
                If bIsFind Then
                    mSqlCon.ConnectionString = GetConnStr(sDatabaseName)
                    mSqlCon.Open()
                    If mSqlCon.State = ConnectionState.Open Then
                        mErr = DBErrCode.CodeNull
                        ' Built again: an opened connection's ConnectionString no longer holds the password.
                        connectionString = GetConnStr(sDatabaseName)
                        ' The result now depends on CheckDatabase, which can still fail with
                        ' DBDoorDBVerLow or an upgrade error.
                        Return CheckDatabase()
                    Else
                        mErr = DBErrCode.DBOpenErr
                        Return False
                    End If
                Else
                    mErr = DBErrCode.DBDatabaseNull
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ' An error code already set by an inner step is kept. Otherwise any unexpected
            ' exception is reported as DBOpenErr.
            If mErr = DBErrCode.CodeNull Then
                mErr = DBErrCode.DBOpenErr
            End If
            Return False
        End Try
    End Function

    Public Function IsConnection() As Boolean
        Try
            If mSqlCon.State = ConnectionState.Open Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when nothing was open. False means only that Close threw.
    ''' </summary>
    Public Function DBClose() As Boolean
        Try
            If IsConnection() = True Then
                mSqlCon.Close()
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 生成登录验证的连接字符串
    ''' </summary>
    ''' <param name="sServerPath">字符串</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLoginValidate(ByVal lLogMode As DBLogMode, ByVal sUserName As String, ByVal sPassword As String, ByVal sServerPath As String) As String
        Dim sqlCB As SqlConnectionStringBuilder = New SqlConnectionStringBuilder()
        ' The connection timeout is 10 seconds for the master check and for every string derived
        ' by GetConnStr.
        sqlCB("Connect Timeout") = 10
        sqlCB("server") = sServerPath
        ' The "{0}" value is only a placeholder. GetConnStr always overwrites InitialCatalog
        ' before the string is used.
        sqlCB("database") = "{0}"
        If lLogMode = DBLogMode.OnWindows Then
            ' In Windows mode, sUserName and sPassword are not written into the string.
            sqlCB("Integrated Security") = "SSPI"
            sqlCB("Persist Security Info") = "true"
        Else
            sqlCB("uid") = sUserName
            sqlCB("password") = sPassword
        End If
        Return sqlCB.ConnectionString
    End Function

    ''' <summary>
    ''' Copies the login string and swaps the catalog. For example, GetConnStr("master") gives the
    ''' same server and credentials with Initial Catalog=master.
    ''' </summary>
    Private Function GetConnStr(ByVal sDatabase As String) As String
        Dim sqlCB As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(mSQLConnStr)
        sqlCB.InitialCatalog = sDatabase
        Return sqlCB.ConnectionString
    End Function

    ''' <summary>
    ''' 检查数据库
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CheckDatabase() As Boolean
        Dim db = GetClientDB()
        Dim oVers As List(Of Model.SystemInfo) = ClownFish.DbHelper.FillList(Of Model.SystemInfo)("Select * from SystemInfo where SystemKey in ('AutoCyreRen')", Nothing, db)

        ' When the AutoCyreRen row is missing, CreateVer builds the tables and adds an in-memory
        ' entry to oVers, so Item(0) below exists even if the inserts failed.
        If oVers.Count = 0 Then
            CreateVer(oVers, db)
        End If

        Dim oVer As Model.SystemInfo = oVers.Item(0)
        oVers = Nothing
        Dim nVer As Int32 = oVer.SystemValue.ToInt32()
        '检查是否向下兼容
        If nVer < 42742 Then
            mErr = DBErrCode.DBDoorDBVerLow
            Return False
        ElseIf Not nVer = mDBVer Then
            Try
                DBUpdate_42948(oVer, db)
                Return True
            Catch ex As Exception
                MsgBoxErr("创建数据库是发生错误：" & vbCrLf & ex.Message)
                Return False
            End Try
        Else
            Return True
        End If
    End Function

#Region "更新数据库"
    Private Sub DBUpdate_42948(ByVal oVer As Model.SystemInfo, ByVal oDB As ClownFish.DbContext)
        Dim nVer As Int32 = 42948
        ' Only raises the stored version; a higher stored value is never lowered.
        If oVer.SystemValue.ToInt32 < nVer Then
            oVer.SystemValue = nVer.ToString
            UpdateVer(oVer, oDB)
        End If

    End Sub
#End Region

#Region "IO版本号"
    ''' <summary>
    ''' 创建数据的IO版本号（仅在DB版本管理表不存在时执行）
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateVer(ByVal oVers As List(Of AccessUpload_Cyreren.Model.SystemInfo), ByVal oDB As ClownFish.DbContext)
        Dim o As New Model.SystemInfo
        o.SystemValue = "42948"
        o.SystemKey = "AutoCyreRen"
        ' Added to the caller's list so CheckDatabase reads the new version without querying
        ' again.
        oVers.Add(o)

        '初建表
        Dim stds As New List(Of String)(30)
        ' Each status table is dropped if present, recreated, then filled with one row per source
        ' row, with an empty SYSTEMID and UploadStatus 0.
        stds.Add("if exists (select 1 from sysobjects where id = object_id('Department_UploadStatus') and type = 'U') drop table Department_UploadStatus")
        stds.Add("CREATE TABLE [Department_UploadStatus](" & _
                    "[DeptID] [int] NOT NULL," & _
                    "[SYSTEMID] [nchar](40) NOT NULL," & _
                    "[UploadStatus] [int] NOT NULL, " & _
                    "CONSTRAINT [PK_Department_UploadStatus] PRIMARY KEY CLUSTERED " & _
                    "([DeptID] ASC,UploadStatus ASC))")
        stds.Add("insert into Department_UploadStatus(DeptID,SYSTEMID,UploadStatus) select DeptID,'',0 from Department")
        stds.Add("if exists (select 1 from sysobjects where id = object_id('Personnel_UploadStatus') and type = 'U') drop table Personnel_UploadStatus")
        stds.Add("CREATE TABLE [Personnel_UploadStatus](" & _
                    "[PersonnelID] [int] NOT NULL," & _
                    "[SYSTEMID] [nchar](40) NOT NULL," & _
                    "[UploadStatus] [int] NOT NULL, " & _
                    "CONSTRAINT [PK_Personnel_UploadStatus] PRIMARY KEY CLUSTERED " & _
                    "([PersonnelID] ASC,UploadStatus ASC))")
        stds.Add("insert into [Personnel_UploadStatus]([PersonnelID],SYSTEMID,UploadStatus) select [PersonnelID],'',0 from Personnel")
        stds.Add("if exists (select 1 from sysobjects where id = object_id('EmplOfEqupt_UploadStatus') and type = 'U') drop table EmplOfEqupt_UploadStatus")
        stds.Add("CREATE TABLE [EmplOfEqupt_UploadStatus](" & _
                    "[EmplOfEquptID] [bigint] NOT NULL," & _
                    "[SYSTEMID] [nchar](40) NOT NULL," & _
                    "[UploadStatus] [int] NOT NULL, " & _
                    "CONSTRAINT [PK_EmplOfEqupt_UploadStatus] PRIMARY KEY CLUSTERED " & _
                    "([EmplOfEquptID] ASC,UploadStatus ASC))")
        stds.Add("insert into [EmplOfEqupt_UploadStatus]([EmplOfEquptID],SYSTEMID,UploadStatus) select [EmplOfEquptID],'',0 from EmplOfEqupt")
        stds.Add("if exists (select 1 from sysobjects where id = object_id('CardRecord_UploadStatus') and type = 'U') drop table CardRecord_UploadStatus")
        stds.Add("CREATE TABLE [CardRecord_UploadStatus](" & _
                    "[CardRecordID] [bigint] NOT NULL," & _
                    "[SYSTEMID] [nchar](40) NOT NULL," & _
                    "[UploadStatus] [int] NOT NULL, " & _
                    "CONSTRAINT [PK_CardRecord_UploadStatus] PRIMARY KEY CLUSTERED " & _
                    "(CardRecordID ASC,UploadStatus ASC))")
        ' Only card records with the listed CodeIndex values and a positive PersonnelID get a
        ' status row.
        stds.Add("insert into [CardRecord_UploadStatus]([CardRecordID],SYSTEMID,UploadStatus) select [CardRecordID],'',0 from CardRecord where CodeIndex in (0,20,21,22,23,24,26,93,137,247,248,249,251,252) and PersonnelID>0")
        stds.Add("Insert Into SystemInfo (SystemValue , SystemKey) Values ( '{0}','{1}')".SF(o.SystemValue, o.SystemKey))

        ' The decompressed script is split on "GO" into separate batches, because GO is a
        ' client-tool batch separator and not a SQL statement the server accepts.
        Dim sds() As String = ZIPDecompress("H4sIAAAAAAAEANVY7WvbRhj/PIP/h4N9qDMkY8vLtkId6tpKcEns4JcPo4SgSJdYTJZU+UTbf2elULZ9WZOSwZYMwtiWbHReOxgM+mUw2NgG25d+WmF3Or3cyZJjOzE4xsb38txzj36/5353J1H84q8nf5x9c/jvi+Hw9+cfnf5w8PHTr4YnZ6+PX2Yz1ZZc6chgs9WsyrVuSwZ3tB1rK3/HdrarPah+UHGR1bUNS9G2V612TzG3Bz3XrMGtbKbSzmZuyWv1RjbzRk2urlfw6Js1aKOq5ZoI6CYqF4Sbct82uIaq4mhcQwuqFteE/eHvACLGXRnkBtCAKgLVZrfRyb21BHYdqw+wgeKgPjTRNg2zjRTkDsC9HnQgYJturBSXArdhUGluN6EzsEwTGtN4DZ8szSuZtrkr33XtqaJlAErzTKamZhM69nx7jhjKwhJLW1hiqQtLPH1Mmc7RltflagcALU9812uCm2+/3+7IG16RC1WgNg23H5SUPgSrreZGKskuqDcacgvcbtYbjBHQQLMBXH9KUA5nT4AD3FgBRS5WOx+Sj4METMCAj5gJGEQRC8RBWKhamldow/vkr67h8HT0gMBH6h5SzgNSbChIt0xSqmiaQ/5v6Q7qaYrXu+Yomqsg2NGp4w1rRzfgZs8yqXvkap7dbWvHm7cGB6oQDWurPcsyshmAPzFEQaWN8WJwDJ+e9NgESS1C0s5HI3FD0jCeIuzDJT44VLEjl6tPwguDdhLCBNKagpRRmNW8t+LoCAjJxH0dUSQhwy7k2cV1Zr3WaziSOUHHTEMGQpgEGA08bGCH33V1O4hHJWOxrR80HqiG5eQpR/iCgQv26UkEI3hMQhuybFAs4A8OhPBDcVcZvtSATTVgk2NszALE9Uj4SD+TI9iZ5dCint/U1Xpf2YPx5Ag4jbxQDBmk0pQ1SGyVC8HLbK5hbHqoMZLtFI7JDhtLOy9FuIxidG5dXu2AZrcTzOxHQyAgo3V/bl1FrgO9oXqescEtIbs85Hj3AIqpkafGTNVNDd7HezbIFQQJf4uCJAlSSZDeFqR3hOsloVh6F1fI7z38uy5Iy9hkWcIbkNzACbTWnP0AgtnQsLJFWNMAY+cS/HU9u1QeyQ4bJFjZYHKNtSoX6Tb75ro+QMDw9Qo7T/EazwmDa6BxaQ5eGUjZMSB1e3mYRFmRhAnZA0SRw0BaXhbFT/8+O37+4+nx/msSHD4bYNAmOGL5GUeSwD9Q+C0MYAk6USaTLsVmGm/N0ZkW1MXoTPEaibjhF+dNIaO0l8LhOSdPXuoZLvmO+VKaGuPFOE1zO7K/GSP721wpDpX+Uggee2FhNxWGXLZ5vtSmRHcxYpOdxnZUg62fS6nqQBIucvS9PegEhKI9J8ZgNLVuDqCDMHmWGZiHnVuUx13LAdQMU/rkt2//PHh0+GE2owxwLKJ4+M/p0Xf7T0/2X/3867OXXx99//joxZe/JGZAgfI/PPnp1cNPnh2Qi/zDz4thUnhVKah+9t/wJLApsYkTDKVT+IHhe7eVwlKOvQ6FFLEWS4D6Gk0r4do1oUDpoxNBfOTiVs8UUNNlcy7UfsqJIkFgkaDunrsWuLSXply8AcBLsyNc81b3uQj7IiCK5BmvMMKlKRGm8EQAT6oW7A5UH9ULpvuqKUba3prjdtKJVIMfka4bs4CeoBzJoHcXXDvGHpHiezDNbjp+mgPe7ErChpegJcmY1xZcTabBvDQz5tqM2sLcWBKkJeq9asqSchPL+a+RJ1EU3/TiUsLFMqIkiRgvupCMuz4nnkLGX/NnVgwmjgTBSIR20U8fE0Nbmgja+KFjUmSZN1MJd5SoN0kYFg1ZP7C0V3g57iVwsjRwysDZj+qDz8uF3nB6b0mZE+RKIZv5H8GFyU2KHQAAAA==").SplitTrim("GO")

        stds.AddRange(sds)

        ' Statements run in list order, so each table exists before it is filled. The first
        ' failure stops the rest, and the exception is swallowed, so CheckDatabase goes on with
        ' the in-memory version.
        Try
            For Each item In stds
                ClownFish.DbHelper.ExecuteNonQuery(item, Nothing, oDB)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' 更新数据库IO版本号
    ''' </summary>
    ''' <param name="oVer">AEDVer对象</param>
    ''' <remarks></remarks>
    Private Sub UpdateVer(ByVal oVer As Model.SystemInfo, ByVal oDB As ClownFish.DbContext)
        ClownFish.DbHelper.ExecuteNonQuery("Update SystemInfo set SystemValue ='{0}' where SystemKey = '{1}'".SF(oVer.SystemValue, oVer.SystemKey), Nothing, oDB)
    End Sub
#End Region

    ''' <summary>
    ''' Returns the live connection object itself, or Nothing after Dispose. Callers share it with
    ''' this instance.
    ''' </summary>
    Public Function GetSQLConnect() As SqlConnection
        Return mSqlCon
    End Function
End Class
