' Opens and tracks a SQL Server connection for the application and prepares its versioned
' database. The parameterized Connection builds a connection string with a database placeholder,
' opens master to check in sysdatabases that the requested database exists, then reopens against
' that database. It then publishes the string in the shared connectionString field and runs
' CheckDatabase. CheckDatabase gets its ClownFish DbContext from GetClientDB, which reads that
' shared field, so the field must be set first. Failures are reported through mErr, read with
' GetErrCode, rather than thrown, and the parameterless Connection reuses the string and name
' stored by an earlier parameterized call.
Imports DataTool

Public Class SqlServer : Implements IDisposable
    ''' <summary>
    ''' Replaced with a new SqlConnection on each Connection call; GetSQLConnect hands out this same
    ''' instance and DBClose closes it.
    ''' </summary>
    Private mSqlCon As SqlClient.SqlConnection
    ''' <summary>
    ''' Template string from GetLoginValidate; stays empty until the parameterized Connection runs,
    ''' so the parameterless overload returns False before then.
    ''' </summary>
    Private mSQLConnStr As String
    Private mDatabaseName As String
    ''' <summary>
    ''' Holds a DBErrCode value describing the last connection attempt.
    ''' </summary>
    Private mErr As Integer
    ''' <summary>
    ''' Version the code expects; CheckDatabase compares the stored AutoPririVio value against it,
    ''' and CreateVer seeds the same number as text.
    ''' </summary>
    Private Const mDBVer As Long = 42948
    ''' <summary>
    ''' Shared by all instances and assigned only after a successful open of an existing database;
    ''' contexts built by GetClientDB before that get Nothing here.
    ''' </summary>
    Public Shared connectionString As String

    Public Sub New()
        mSqlCon = New SqlClient.SqlConnection
    End Sub

    ''' <summary>
    ''' The shared constructor runs once before the type is first used, so ClownFish is configured
    ''' before any GetClientDB call.
    ''' </summary>
    Shared Sub New()
        ConfigClownFish()
    End Sub

    Private Shared Sub ConfigClownFish()
        ClownFish.DbHelper.DefaultCommandKind = ClownFish.CommandKind.SqlTextWithParams

        ClownFish.DbContextDefaultSetting.AutoRetrieveOutputValues = True
        ClownFish.DbContextDefaultSetting.ListResultCapacity = 100

        ' 注册默认数据库，原则上不推荐这么用
        ClownFish.DbContext.RegisterDbConnectionInfo("SQLServer", "System.Data.SqlClient", "@", "server=(local);database=card3500;uid=sa;password=YOUR_PASSWORD;")
        ClownFish.Profiler.TryStartClownFishProfiler()

        ' 在只有一个Model程序集的情况下，这么处理 - 编译特定命名空间的所有类型，更明确和可控
        ClownFish.BuildManager.CompileModelTypesSync( _
             ClownFish.BuildManager.FindModelTypesFromCurrentApplication(Function(t) t.Namespace = "AccessUplaod_PririVio.Model"), True)

        ' The lambda is the condition handed to ClownFish; it turns true once more than 500
        ' requests have been counted.
        ClownFish.BuildManager.StartAutoCompile(Function() ClownFish.BuildManager.RequestCount > 500)
    End Sub

    ''' <summary>
    ''' Builds a new context on each call from the registered provider name and the current shared
    ''' connectionString.
    ''' </summary>
    Public Shared Function GetClientDB() As ClownFish.DbContext
        Return New ClownFish.DbContext("SQLServer", connectionString, False)
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        If mSqlCon IsNot Nothing Then
            mSqlCon.Dispose()
        End If
        ' Clearing the field makes a later IsConnection hit a NullReferenceException, which it
        ' catches and reports as False.
        mSqlCon = Nothing
    End Sub

    Public Function GetErrCode() As Integer
        GetErrCode = mErr
    End Function

    ''' <summary>
    ''' Reconnects straight to the stored database name, skipping the existence check and
    ''' CheckDatabase.
    ''' </summary>
    Public Function Connection() As Boolean
        If String.IsNullOrEmpty(mSQLConnStr) Then Return False
        If String.IsNullOrEmpty(mDatabaseName) Then Return False
        mSqlCon = New SqlClient.SqlConnection(GetConnStr(mDatabaseName))
        Try
            mSqlCon.Open()
            mErr = DBErrCode.CodeNull
            Return True

        Catch erm As System.Data.SqlClient.SqlException
            ' Handle error
            Dim i As Integer
            ' mErr is not reset in this overload, so if no entry matches a known number it keeps
            ' its previous code; each unmatched entry shows its own message box.
            For i = 0 To erm.Errors.Count - 1
                Dim sqe As System.Data.SqlClient.SqlError = erm.Errors(i)

                Select Case sqe.Number
                    Case 53
                        ' Number 53 sets an error code only when its State is 0.
                        If sqe.State = 0 Then
                            mErr = DBErrCode.DBConnectionErr
                        End If

                    Case 10061 '远程计算机拒绝
                        mErr = DBErrCode.DBConnectionErr

                    Case 10060 '连接不上的
                        mErr = DBErrCode.DBConnectionErr

                    Case 18470  '身份验证失败
                        mErr = DBErrCode.DBSQLUserErr

                    Case Else '未知
                        MsgBox("连接数据库发生错误：" & erm.Message, , "提示")
                End Select
            Next
            Return False
        End Try
    End Function

    Public Function Connection(ByVal lLogMode As DBLogMode, ByVal sUserName As String, ByVal sPassword As String, ByVal sDatabaseName As String, ByVal sServerPath As String) As Boolean
        ' Starts from CodeNull, so a failure whose number matches no case leaves CodeNull even
        ' though the method returns False.
        mErr = DBErrCode.CodeNull
        Try
            ' Stored in the fields so that the parameterless Connection can reconnect later.
            mSQLConnStr = GetLoginValidate(lLogMode, sUserName, sPassword, sServerPath)
            mDatabaseName = sDatabaseName
            ' master exists on every SQL Server instance, so it can be opened before the target
            ' database is known to exist.
            Dim sConnStr = GetConnStr("master")
            Dim sSql As String = "SELECT name FROM master.dbo.sysdatabases WHERE name=@name;"

            '先打开master数据库，用于判断sDatabaseName是否存在
            mSqlCon = New SqlClient.SqlConnection(sConnStr)
            Try
                mSqlCon.Open()
            Catch erm As System.Data.SqlClient.SqlException
                ' Handle error
                Dim i As Integer
                For i = 0 To erm.Errors.Count - 1
                    Dim sqe As System.Data.SqlClient.SqlError = erm.Errors(i)

                    Select Case sqe.Number
                        Case 53
                            If sqe.State = 0 Then
                                mErr = DBErrCode.DBConnectionErr
                            End If

                        Case 10061
                            mErr = DBErrCode.DBConnectionErr

                        Case 10060
                            mErr = DBErrCode.DBConnectionErr

                        Case 18470
                            '身份验证失败
                            mErr = DBErrCode.DBSQLUserErr

                        Case Else
                            MsgBox("连接数据库发生错误：" & erm.Message, , "提示")
                    End Select
                Next
            End Try
            Dim IsExist As Boolean = False
            '判断数据库是否存在
            If mSqlCon.State = ConnectionState.Open Then
                Dim msSqlCmd As SqlClient.SqlCommand
                Dim msSqlReader As SqlClient.SqlDataReader
                msSqlCmd = New SqlClient.SqlCommand(sSql, mSqlCon)
                ' A Nothing name is sent as an empty string, which matches no database and ends in
                ' DBDatabaseNull.
                msSqlCmd.Parameters.AddWithValue("@name", If(sDatabaseName, String.Empty))
                msSqlReader = msSqlCmd.ExecuteReader()

                If msSqlReader.HasRows Then
                    IsExist = True
                Else
                    IsExist = False
                End If
                ' The reader must be closed before the connection is closed and its
                ' ConnectionString changed.
                msSqlReader.Close()
                mSqlCon.Close()

                If IsExist Then
                    ' Reusing the same object with a new connection string is allowed because it
                    ' was just closed.
                    mSqlCon.ConnectionString = GetConnStr(sDatabaseName)
                    mSqlCon.Open()
                    If Me.mSqlCon.State = ConnectionState.Open Then
                        mErr = DBErrCode.CodeNull
                        connectionString = GetConnStr(sDatabaseName)
                        Return Me.CheckDatabase()
                    Else
                        mErr = DBErrCode.DBOpenErr
                        Return False
                    End If
                Else
                    '数据库不存在
                    mErr = DBErrCode.DBDatabaseNull
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function IsConnection() As Boolean
        '判断是否连接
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

    Public Function DBClose() As Boolean
        '关闭数据库的连接
        Try
            ' Closing happens only when open; the result is True unless Close itself throws.
            If (Me.IsConnection()) Then
                Me.mSqlCon.Close()
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function GetLoginValidate(ByVal lLogMode As DBLogMode, ByVal sUserName As String, ByVal sPassword As String, ByVal sServerPath As String) As String
        Dim loginValue As New SqlClient.SqlConnectionStringBuilder

        ' Bounds a failed open to about 10 seconds.
        loginValue("Connect Timeout") = 10
        loginValue("server") = sServerPath
        ' "{0}" is a placeholder that GetConnStr later replaces with "master" or the target
        ' database name.
        loginValue("database") = "{0}"
        ' Every mode other than OnWindows uses the SQL login path with user name and password.
        If lLogMode = DBLogMode.OnWindows Then
            'Windows身份验证
            loginValue("Integrated Security") = "SSPI"
            loginValue("Persist Security Info") = "true"
        Else
            'SQL SERVER身份验证
            loginValue("uid") = sUserName
            loginValue("password") = sPassword
        End If

        Return loginValue.ConnectionString
    End Function

    Private Function GetConnStr(ByVal sDatabase As String) As String
        Dim sqlCB As New SqlClient.SqlConnectionStringBuilder(mSQLConnStr)
        ' The builder treats "database" and InitialCatalog as one keyword, so GetConnStr("master")
        ' turns a template holding database={0} into the same string with Initial Catalog=master.
        sqlCB.InitialCatalog = sDatabase
        Return sqlCB.ConnectionString
    End Function

    Private Function CheckDatabase() As Boolean
        Dim db = GetClientDB()
        ' Reads every SystemInfo row keyed AutoPririVio through the context bound to the shared
        ' connectionString.
        Dim oVers = ClownFish.DbHelper.FillList(Of Model.SystemInfo)("Select * from SystemInfo where SystemKey in ('AutoPririVio')", Nothing, db)
        Dim oVer As Model.SystemInfo = Nothing
        If oVers.Count = 0 Then
            ' CreateVer adds a row to this same list, so oVers(0) below exists even when the
            ' script stores nothing.
            CreateVer(oVers, db)
        End If
        oVer = oVers(0)
        oVers = Nothing

        If oVer.SystemValue.ToInt32 <> mDBVer Then
            Try
                Return True
            Catch ex As Exception
                MsgBoxErr("创建数据库时发生错误：" & vbCrLf & ex.Message)
                Return False
            End Try
        End If
        Return True
    End Function

    Private Sub DBUpdate_42948(ByVal oVer As Model.SystemInfo, ByVal oDB As ClownFish.DbContext)
        Dim iLastVerID As Integer = CInt(mDBVer)
        ' Only raises the version: a stored 42000 becomes 42948 and is written back, while an
        ' equal or higher value is left unchanged.
        If oVer.SystemValue.ToInt32() < iLastVerID Then
            oVer.SystemValue = iLastVerID.ToString()
            UpdateVer(oVer, oDB)
        End If
    End Sub

    Private Sub CreateVer(ByVal oVers As List(Of Model.SystemInfo), ByVal oDB As ClownFish.DbContext)
        ' The row is added to the caller's list in memory first; the script run below is what
        ' touches the database.
        Dim oVer As New Model.SystemInfo
        oVer.SystemValue = "42948"
        oVer.SystemKey = "AutoPririVio"
        oVers.Add(oVer)
        Dim strList As New List(Of String)(30)

        ' ZIPDecompress expands the packed text into a SQL script.
        Dim strCmd As String = ZIPDecompress("H4sIAAAAAAAEANVZzW8bRRQ/x5L/hydxsI3Wlj8aoFJd1bW3raljW/4AqsiKNt5JsuDsWutdaP4dClIFXFpSFQEtUktLGxANbdUDUo9IIOiBC5dSxMzOfsysdxw7TiC1YmU8896bN+/3m/d2ZrU1QBe1kTWC5AgNUN+CHKyZxiaMtkbG6ru4YwQfbCATgaZCEWjXiqYmExU0VExrE+nWSnc4MBS1bSmWPUqkQNFVsLaGCMsnuvi3ahpDsJTVAQKBUjx2thGPlVtyqSNDp3S6JsOyQLSXjMfImFWt9GBZ060e1BsdqHdrNckdqSubCI/p7ytmf0Mxe8lCNgW6YYFuDwYSYCnOYNgKFig36u1Oq1Std2C5eX5F5Ao0W9WlUusCnJcvQLnWbXfkllyBpO9fqV2WWA3SkUrR1Wr6CJkW4LkNUViS1I7kLYqzlQIXsLBQlgIY2HTn2zfSTWSODF1HgxmAjtaJwjla0oHZH4rGuosDWFWRrmrW1gS8IZ2G+8+uP33y0Zd39gY/+GC1bDp95dnOzd1bj/+69NmP2/cfbH966SuAHO1++JPXkfc6vvh791YgV/Dlbn7+wjMwxi5BAITk4qIyLcOEYebMSWxIo9nGyy8TYQsLlxVT7XnU80XmZR6x2kJ9w1RnoJ5AKYp7AlEclWDE4d6qts7zZA8WhSAWzSPCmJ19MsT7Du3QXClvoP57JdsyqPWVdzRlCemh4Da94DZbjbJc6bZkEKpSn9Lpr/+4+tvOd9f/fLS7++vDTwjpr327e2vnxc2nPgCBtWV11ehlloVGe/FYqR2PnZbPVuvx2EJFLtdKWO0UyXdlw9Ydgkun5M3hgPlJo+d3YMURslilImTjMbLNnf5Au8h2s1Z8hTFbRT/45Ua33km+mgpnYA51FxC268TJXMoz67siMhu9k/ewyqxEZFdAUrFhx7ZjiImr32Ih8Vs8MEybmmvLNbncAbAzblGzM+y8Eu0nVQ7OtBpLwgjbrtO8Opw4CTlnIgKjO5edYRKaRDTYFBiyIMEw03SKLGmUDdVptNFF559lq1ukUVcszdBJq6SqJvm/ZKxqA9TcMHSsoGWaWr+6qazjtuoviDrlrMp3CO90GEK1Xpdb8GaD0N8vTsHKiZAKjTqeJujEaaPoGsfNVvXsuQ40up1xOwIyYZs2tclEB5vkogU1+YzIrLtCYkhzDdGOIl2/ZZuoWqEab5/DWQ+SEWCloFSvOCMMKGQkkUh5m9Hdki6cFs5UuSz+QD9TUSyloxGwwijaGTbDSli2aZhW3d7k0Rly8zIIBdpkgX0GIuEu8iLa56Z2Qsp1hNEWAzSk5niAhpMAcjccj0w/gMMBh5EhAC1E7SScAJwigReD90BVV9FFnGUhmZXy+C8n5fNSviDlj0n516TjBSlXeB3/IN838Pe4lF/EIot5WmiGEeDGY3K9cmgVDkdSVSwUhD3yqWKWwiewyD1yTF/xBNZChRD/2Y6ckHIk8bMdRTdyr9RwPGHghg3bERgIM3XAdVAXmOcux+x/glyQ5w4KubDF+ZALW+ORo2cLDqn84iJ7VCBxxRHD0E7xHOHmeLL9uAMhi/V4CcdxwpOmQjNNluZIJ3JqatIJDHg1i9CNNv9Hovm59KB4FjI4H81CxuZk2cTHSraoMExjuw+XbgLvpmZbtH6oeA7Y34dIO2vd9JAM/KKn9RDFLNM/25ra+joyYYLuobhFqbY/t6juobhVcWi0P7eoLnWrbyJCL0/e3XkTgox3maF7cv5gj264NcME99Ylnb76y73ftz++/mE8puCNvpBOP7h9+87O7o3LT/7ZfvTw2r3vH1/ZuXb7+ZO7d2/8cPnGo29+jty0kVdQoQuoyOsnweUTmYK9GIreGEn2UDThUsg7K4ezgcTeC3nXQnRapMZjXN6bJvaUSXvG3k0W6TQJxBGNvWgfHEj+9UJM90Uop+bcM9MqWtd0HJWF7my5NX+gzlBfMKtoYwpfGBoWhxmWYXCGnQ+fjEKOTkr6/IlpH9yk6WRPbrqFL50mnDia3DzwxwEamkgCZKeGnaVgYZ8OeLAeSBVinlyrMxftMeXDcWz2sj2mfDiOzV64x5SnrNxjkea2aDD68tbu/b025Gq24OVhuFTPEuyIWh0Z7O7RL9Z7lOx5DuaTiqOoUE995s7P70J0eZ7kgcehosrc0nN1WQ3cmnz092+uZ2dfRDWOZF9Frsm4wL8s5Xgeqk1dhafmV2GmeQ+wkDA3lbOfl8eUp3zUG9Pj2BWMRhWSo8su10XR5TH3DpqvIFwB4cRC1cPFc/53BMxz3cksRY2WdKiSOtjeGllos6qvGZCk7beUgY1AckfOo60UOF14XZA4lj++uJiQEuRezXvn/S8Un/hyCCUAAAA=")

        ' GO is a batch separator understood by client tools, not by the server, so each batch is
        ' executed on its own.
        Dim strList2 = strCmd.SplitTrim("GO")
        strList.AddRange(strList2)

        ' The first failing batch stops the rest and the exception is swallowed, so CheckDatabase
        ' carries on with the in-memory row.
        Try
            For Each str As String In strList
                ClownFish.DbHelper.ExecuteNonQuery(str, Nothing, oDB)
            Next
        Catch ex As Exception
            '数据库为创建表
        End Try

    End Sub

    Private Sub UpdateVer(ByVal oVer As Model.SystemInfo, ByVal oDB As ClownFish.DbContext)
        ' The anonymous object's members take the names SystemValue and SystemKey from the
        ' accessed properties, supplying @SystemValue and @SystemKey.
        ClownFish.DbHelper.ExecuteNonQuery( _
            "Update SystemInfo set SystemValue = @SystemValue where SystemKey = @SystemKey", _
            New With {oVer.SystemValue, oVer.SystemKey}, _
            oDB)
    End Sub

    ''' <summary>
    ''' Returns the live field, which may be closed, or Nothing after Dispose.
    ''' </summary>
    Public Function GetSQLConnect() As System.Data.SqlClient.SqlConnection
        Return mSqlCon
    End Function
End Class
