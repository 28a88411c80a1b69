' Opens the SQL Server database the program works against and brings its schema to the version
' this build expects. The five-argument Connection first opens master to confirm that the named
' database exists. It then reopens on that database, stores the string in the shared
' connectionString field and calls CheckDatabase. CheckDatabase works through GetClientDB rather
' than mSqlCon, so connectionString must be set before it runs; it creates the base schema when no
' version row exists and then upgrades. Connection reports failure as False plus a code read
' through GetErrCode, and the shared constructor configures ClownFish once before any member is
' used.
Imports System.Data.SqlClient
Imports ClownFish
Imports DataTool
Public Class SqlServer
    Implements IDisposable

    ''' <summary>
    ''' The one connection this instance holds; each Connection call replaces it, Dispose releases
    ''' it, and GetSQLConnect hands out this same object.
    ''' </summary>
    Private mSqlCon As New SqlConnection

    ''' <summary>
    ''' Built by GetLoginValidate; empty until the five-argument Connection has run, which is what
    ''' the parameterless Connection tests first.
    ''' </summary>
    Private mSQLConnStr As String

    Private mDatabaseName As String

    ''' <summary>
    ''' Result code: 0 success, 1 database name not found, 2 server unreachable, 3 login rejected, 4
    ''' database did not open or an exception was thrown.
    ''' </summary>
    Private mErr As Integer

    ''' <summary>
    ''' Schema version this build expects. CheckDatabase compares it with the AutoDalsarex row in
    ''' SystemInfo.
    ''' </summary>
    Private Const mDBVer As Long = 42987

    ''' <summary>
    ''' Shared constructor, so the ClownFish setup runs once per process before the first use of
    ''' SqlServer, the shared GetClientDB included.
    ''' </summary>
    Shared Sub New()
        ConfigClownFish
    End Sub

    Private Shared Sub ConfigClownFish()

        DbHelper.DefaultCommandKind = CommandKind.SqlTextWithParams

        DbContextDefaultSetting.AutoRetrieveOutputValues = True

        ' 设置列表读取时的最大容量
        DbContextDefaultSetting.ListResultCapacity = 100

        ' 注册主数据库连接信息
        DbContext.RegisterDbConnectionInfo("SQLServer", "System.Data.SqlClient", "@",
            "server=(local);database=card3500;uid=sa;password=YOUR_PASSWORD;")

        Profiler.TryStartClownFishProfiler()

        ' Compiles the model types whose namespace equals this literal exactly; the lambda passed
        ' to StartAutoCompile below returns True once BuildManager.RequestCount exceeds 500.
        BuildManager.CompileModelTypesSync(BuildManager.FindModelTypesFromCurrentApplication(
            Function(t As Type) t.Namespace = "AccessUpload_solrotix.Model"), True)

        '
        ' 启动后台任务，自动编译新的Model类型
        '
        BuildManager.StartAutoCompile(Function() BuildManager.RequestCount > 500)

    End Sub

    ''' <summary>
    ''' Shared by every instance: the last five-argument Connection that reaches its database sets
    ''' it, and GetClientDB reads it on every call.
    ''' </summary>
    Public Shared connectionString As String

    Public Shared Function GetClientDB() As ClownFish.DbContext
        Return New ClownFish.DbContext("SQLServer", connectionString, False)
    End Function

    ''' <summary>
    ''' Afterwards mSqlCon is Nothing, so IsConnection returns False through its catch, and both
    ''' Connection overloads build a new connection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mSqlCon Is Nothing Then mSqlCon.Dispose()
        mSqlCon = Nothing
    End Sub

    Public Function GetErrCode() As Integer
        Return mErr
    End Function

    ''' <summary>
    ''' Reopens the database remembered from the last five-argument call. It returns False without
    ''' trying when none has been set. The stored string holds a {0} placeholder that GetConnStr
    ''' replaces with the database name.
    ''' </summary>
    Public Function Connection() As Boolean
        ' These early returns leave mErr untouched, so GetErrCode still reports the previous
        ' attempt.
        If String.IsNullOrEmpty(mSQLConnStr) = True Then Return False
        If String.IsNullOrEmpty(mDatabaseName) = True Then Return False

        mSqlCon = New SqlConnection(GetConnStr(mDatabaseName))
        Try
            mSqlCon.Open()
            mErr = 0
            Return True
        Catch ex As SqlClient.SqlException
            ' Each SqlError is mapped in turn and a later match overwrites an earlier one; any
            ' other number shows a message box and leaves mErr as it was.
            For i As Integer = 0 To ex.Errors.Count - 1
                With ex.Errors(i)
                    Select Case .Number
                        ' Error 53 counts as unreachable only when its State is 0; with any other
                        ' State mErr is not changed.
                        Case 53
                            ' 无法访问 SQL Server，也许服务器已经关闭了：实例调用未成功；也许网络不通
                            If .State = 0 Then mErr = 2
                        ' 10061 and 10060 are the Winsock errors for a refused and a timed-out
                        ' connection.
                        Case 10061
                            mErr = 2
                        Case 10060
                            mErr = 2
                        Case 18470
                            ' 18470
                            ' 客户端尝试登陆的帐户尚未列入系统中心，也没有经过适当的验证，被禁止登陆
                            mErr = 3
                        Case Else
                            MsgBox("连接数据库发生错误：" & ex.Message, vbOKOnly, "提示")
                    End Select
                End With
            Next
        End Try
        ' Reached only after a SqlException; any other exception type from Open passes to the
        ' caller.
        Return False
    End Function

    Public Function Connection(ByVal lLogMode As DBLogMode,
                               ByVal sUserName As String,
                               ByVal sPassword As String,
                               ByVal sDatabaseName As String,
                               ByVal sServerPath As String) As Boolean

        ' Cleared first, so a code left by an earlier call cannot outlive a success.
        mErr = 0
        Try
            ' Both fields are stored before anything opens, so even a failed attempt lets the
            ' parameterless Connection retry the same server and database.
            mSQLConnStr = GetLoginValidate(lLogMode, sUserName, sPassword, sServerPath)
            mDatabaseName = sDatabaseName
            ' The target database may not exist yet, so the first connection goes to master and
            ' its name is looked up in sysdatabases.
            Dim strConn As String = GetConnStr("master")
            Dim query As String = "SELECT name FROM master.dbo.sysdatabases WHERE name=@name;"

            mSqlCon = New SqlConnection(strConn)
            Try
                mSqlCon.Open()
            Catch ex As SqlClient.SqlException
                For i As Integer = 0 To ex.Errors.Count - 1
                    With ex.Errors(i)
                        Select Case .Number
                            Case 53
                                ' 无法访问 SQL Server，也许服务器已经关闭了：实例调用未成功；也许网络不通
                                If .State = 0 Then mErr = 2
                            Case 10061
                                mErr = 2
                            Case 10060
                                mErr = 2
                            Case 18470
                                ' 18470
                                ' 客户端尝试登陆的帐户尚未列入系统中心，也没有经过适当的验证，被禁止登陆
                                mErr = 3
                            Case Else
                                MsgBox("连接数据库发生错误：" & ex.Message, vbOKOnly, "提示")
                        End Select
                    End With
                Next
            End Try

            Dim bIsFind As Boolean = False
            If mSqlCon.State = ConnectionState.Open Then
                Dim sqlCmd As New SqlCommand(query, mSqlCon)
                ' A Nothing name is sent as an empty string, which matches no database, so the
                ' call ends with mErr 1.
                sqlCmd.Parameters.AddWithValue("@name", If(sDatabaseName, String.Empty))
                Dim rdr As SqlDataReader = sqlCmd.ExecuteReader()
                If rdr.HasRows = True Then
                    bIsFind = True
                Else
                    bIsFind = False
                End If

                ' Closed before the connection is reused, since a SqlConnection allows only one
                ' open reader by default.
                rdr.Close()

                ' ConnectionString cannot change while the connection is open, so it is closed
                ' before being pointed at the target database.
                mSqlCon.Close()

                If bIsFind = True Then
                    mSqlCon.ConnectionString = GetConnStr(sDatabaseName)
                    mSqlCon.Open()

                    If mSqlCon.State = ConnectionState.Open Then
                        mErr = 0
                        ' Set before CheckDatabase, which reaches the database only through
                        ' GetClientDB.
                        connectionString = GetConnStr(sDatabaseName)
                        ' The version check decides the result, so a database that opened can
                        ' still return False when the upgrade fails, with mErr left at 0.
                        Return CheckDatabase()
                    Else
                        mErr = 4
                        Return False
                    End If
                Else
                    mErr = 1
                    Return False
                End If

            Else
                Return False
            End If

        Catch ex As Exception
            ' Also catches exceptions from CheckDatabase's version read and from CreateVer, which
            ' are not caught inside CheckDatabase.
            mErr = 4
            Return False
        End Try

    End Function

    Public Function IsConnection() As Boolean
        Try
            ' The catch covers mSqlCon being Nothing after Dispose.
            If mSqlCon.State = ConnectionState.Open Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function DBClose() As Boolean
        Try
            If IsConnection() = True Then
                mSqlCon.Close()
            End If
            ' True also when nothing was open; False only when Close throws.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a connection string whose database is the literal {0}, replaced later by
    ''' GetConnStr. Mode 0 uses Windows authentication; any other mode uses the user name and
    ''' password. Connect timeout is 10 seconds.
    ''' </summary>
    Private Function GetLoginValidate(ByVal lLogMode As DBLogMode, _
                            ByVal sUserName As String, _
                            ByVal sPassword As String, _
                            ByVal sServerPath As String) As String
        Dim result As New System.Data.SqlClient.SqlConnectionStringBuilder

        result("Connect Timeout") = 10
        result("server") = sServerPath
        ' {0} only marks the database slot; GetConnStr overwrites the whole Initial Catalog value,
        ' so it is never used as a format argument.
        result("database") = "{0}"
        If lLogMode = DBLogMode.OnWindows Then
            result("Integrated Security") = "SSPI"
            result("Persist Security Info") = "true"
        Else
            result("uid") = sUserName
            result("password") = sPassword
        End If
        Return result.ConnectionString
    End Function

    ''' <summary>
    ''' Parses the stored string and replaces Initial Catalog, keeping every other key; for example
    ''' a stored {0} with sDatabase Sales becomes Initial Catalog=Sales.
    ''' </summary>
    Private Function GetConnStr(ByVal sDatabase As String) As String
        Dim sqlCB As New SqlConnectionStringBuilder(mSQLConnStr)
        sqlCB.InitialCatalog = sDatabase
        Return sqlCB.ConnectionString
    End Function

    ''' <summary>
    ''' Reads the AutoDalsarex version row. It creates the schema and the row when the row is
    ''' absent, then upgrades when the stored value differs from mDBVer. Returns False only when the
    ''' upgrade throws.
    ''' </summary>
    Private Function CheckDatabase() As Boolean
        ' Schema work uses a ClownFish context built from the shared connectionString, not
        ' mSqlCon.
        Dim dbd As ClownFish.DbContext = GetClientDB()

        ' Only the AutoDalsarex key is read; if several rows share it, the first one returned is
        ' used.
        Dim oVers As List(Of Model.SystemInfo) = DbHelper.FillList(Of Model.SystemInfo)(
            "Select * from SystemInfo where SystemKey in ('AutoDalsarex')", Nothing, dbd)

        ' CreateVer appends its new row to this same list, which is why oVers(0) is valid
        ' afterwards.
        If oVers.Count = 0 Then
            CreateVer(oVers, dbd)
        End If

        Dim oVer As Model.SystemInfo = oVers(0)
        oVers = Nothing
        ' Example: a fresh database stores 42948, which differs from 42987, so DBUpdate_42987
        ' runs; a stored 42987 returns True at once. A value above 42987 also differs, but
        ' DBUpdate_42987 then does nothing, because its test is less-than.
        If oVer.SystemValue.ToInt32 <> mDBVer Then
            Try
                DBUpdate_42987(oVer, dbd)
                Return True
            Catch ex As Exception
                MsgBoxErr("检查数据库时发生错误：" & vbCrLf & ex.Message)
                Return False
            End Try
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Runs the embedded upgrade script when the stored version is below 42987, then records 42987.
    ''' If a batch throws, the loop stops and the exception passes to the caller, so the version is not written.
    ''' </summary>
    Private Sub DBUpdate_42987(ByVal oVer As Model.SystemInfo, ByVal oDB As ClownFish.DbContext)

        Dim lVer As Integer = 42987
        ' Only a value strictly below 42987 runs the script; an equal or higher value leaves the
        ' schema and the row untouched.
        If oVer.SystemValue.ToInt32 < lVer Then

            Dim lSql As New List(Of String)(300)
            ' The decompressed script is split on the GO separator, because GO is not T-SQL and
            ' each batch has to go out as its own command.
            Dim sSqls() As String = ModZIP.ZIPDecompress("H4sIAAAAAAAEALVWS2/TQBA+N1L+w0gcmiA3yoMClZqqITYlKHWiPIREVVWud1EsHHvrrAXlJ8ENgbggDggJ0QsVnLmDxIUfgMSs13b8iFUiRNq1dicz34y/b2aVKSMGp6C6rncyZbZrkDE3uL+ABeWQNLQb8GRGPenaU8FyoFIubSyoTU0O9Mxn3CLwyHPnoJ35FptTh4cRmvhyrAchoX9kWukfgaE/ZohCwrxBRL5cGZkpuCr+yqWDQbnU6U+0EQxHg66mTkcaHJFT97h2xLyT7oyajzs+d2XwybOZPzMsRBfEiEQS7hgxxuXSHe2gp2NV/j/y9r+Ji/zH1PDMWcTbteg4MU5tGpCzIRb+E89lwIU541UuabpaLkkat7be/nz54+Ljm19fLy+/f3n+6fOrF68/XL6/+P3u2zokPwxIznCqat1+B8P2BVVd18f3shzeriv72pzZOYNK07YRNV2PJEzyxYQgS8R2zEx3MNUnlevVoo7y4cE9DasBv5ay7+5BIyAuAI4rKwIeUm/hOg61r+zXOoICfmLc6AX/HboV15sgqQi2a3hEul2Fu7vXqEYkB0AJ5eJdUr14l1HQWEDynNYysQ+SCY7GWl/rTjLSKHiWU6b4tQ4hmJ9QBUgtHBoF7Frf5I5uzKmEuTsaHMJK7Xu6jq18fyAaU3guR43AQI8TQTuCx302pu+aBrdcB2wRQoLcQYgdbbMRUdHhfIApc0VmDDXjg4yQPVpZ0aNV6OgqVGTA5JyJaDQaDsFShq7HdX8uTGK0N2I+455CEgW9C+r1CHWIxc+VLN1JklltKGgVm0P31LLpcOY6eBRfqHRhQoLwgr7Nkx47ApNEJKrD0lnqnA1WKTM8vpSM1ZaWUDg0rNJtpQpmUgV/XRXSTIpvNjelFil9mhIu+QwnK6lLzHoKc70rAZO18snCNpgMhlBp1PFTxfpUgxsTS2ibH7flXSH6xYz6SrRBunWInBgxhKZslURDLFGQ66waRddRZ4wdEwiTLCIQJ2UobKocHJNwazVZ7uogYVHRpdCOXr2n/vXECnF7DqFPMR9U6go0xWrgauJq4bqB66YCO7hvtG4JQ/C4LR47+NgWztvNagjJCtuPZOrACyGws5w5+B3wB/bULpYvCgAAAA==").SplitTrim("GO")
            lSql.AddRange(sSqls)

            Try
                For Each sTemp As String In lSql
                    DbHelper.ExecuteNonQuery(sTemp, Nothing, oDB)
                Next
            Catch ex As Exception
                Throw
            End Try

            ' Written only after every batch has succeeded, so a failed upgrade keeps the old
            ' version and is retried on the next connection.
            oVer.SystemValue = lVer.ToString
            UpdateVer(oVer, oDB)
        End If
    End Sub

    ''' <summary>
    ''' Builds the base schema and its version row for a database that has neither; the row object
    ''' is added to oVers before any SQL runs.
    ''' </summary>
    Private Sub CreateVer(ByVal oVers As List(Of Model.SystemInfo), ByVal oDB As ClownFish.DbContext)
        Dim oVer As New Model.SystemInfo
        ' Recorded as the version of the base script; CheckDatabase then sees it differs from
        ' mDBVer and upgrades straight away.
        oVer.SystemValue = "42948"
        oVer.SystemKey = "AutoDalsarex"
        oVers.Add(oVer)

        Dim lSql As New List(Of String)(300)
        ' This script is split on the marker [GO], not on the plain GO used by the upgrade script.
        Dim sSqls() As String = ModZIP.ZIPDecompress("H4sIAAAAAAAEANVazY/bRBQ/Eyn/w5M4bIKcKB9toaKpmiamhKZOlA+hsopW3ni6a8jaxnGg5c+hICHgQltUVGgPhQJdobIUVE69ICFRAQcuvUAlZjz+mBnb+dq03UabyJ6Z9+b5/X7vzZvx6ucAndfHzhgyYzRCQweKcM42d2B8YWxuvokbxvDuNrIR6BpUgDZt6Fpmrappds3U0MYb25NtVV/Lgmpo4FywEB631sf3mm1a4KibIwTC4HRq/VRrkE7VOnK1J0OverIpw7q2aQ7y68LQQSadei5oHMC6MdxW7UGmXMiC0uqB0m82JTKkrTrbYfchsZto6GHj8BBHNy7ohjNgB0CtpXR7nWpD6cF6+/SGaAW0O40z1c5ZOC2fhVqz3+3JHbkO6ZRgXrVbI9rwx58Q1PEwncpm/WfWl/Z4G9lj0zDQaKNvjUxV6zqqMxlPd3y8TLz/48cSAMKuRh07UHTeen+M7IaGDE13LhAM3lHtECXDdMCYjEYSQC4Ht/++ev/eB9duARFjpxHVQvjBYoVc7rO/d2/s3fzl4cVP71y5/eOVTy5+CVCkzXd/8htKfsMX/+3dDMeVg3E3Lj/yFWALZvJKoEWCixLYkeH9RrjBirkNvgWEJgxJDOxRB7BHzGRcOO0SiwE3TTBFFjzCWXleFN8TSQdL1lRbG0gFCbR8HVlOHY2H8EqndSYkEljQUBS5A6+1GgrgQart7GBh0KClYNVhS6OOCUn1NOr7pz8xrYOGpq0twP8EofgASBiMPR32uAGwqW/xZJ1BZYFFSfMk0YidPZZFCcSZ83k4dQFJ2CFSgZIgbNs/nHXTtBcAMjI8HsLIMPywpG0Z2FzBrhLmhuIRJjfMyh0i6FHLkuCm9rpAUwtIblgqc0zxhqc6KVN05aZc6wHKy29PSPhK3hWWKEijfHPoGG5uoLzAXbrlJgHEJoemOVQd3TRgRFIDcqXcpDDyL2M/++eWZW/UttHwrerEMekDxlcpbZ9j7U6rJtf7HRkSRX2rcrmv/rr0YPe7q//8vLf3x92PyUry+Td7N3cf3bgfsDHU51U1iWqxxmo3nTopn2oouJSoy7VmFYudIPDUzInhQlkpSCfkHWsUaagjvo0GJ9OEVeK/MXIYjZXAn7VWX+llXshSt0bYAhN4/VXMSYBJnms/dhxDkfUVB5YlKY5fwDzs2KZKIUuLp0Cv/4D7V10O7GWclKQ2IXPG6D12vJj1newqYpALrlj0gisBQXUM7D2PJXPtTkZ85IUoD42E72mES5O8H85kNfej14s9Rd1BVI0bwLHYh5FMR4ZR7i71/kTuIu+liYgMnwK0mBQgSgiVNwzpXEG2q8AwuKESlKOZGI5moarghEoFejToCVzYh4H3mEqIOI8ro0Tnsi618m3iRHJxxtzUR6i9bRr4lnS4qZFxbwJLoy5mqyz3sRnrsO0Wdy8Kz12LzefzIevzyaI+5z1Jeta85MuhUaLq2F8vjlhcAq9zOhdLAHiycnQyjwa9VhsyxQL+ZLF9ddVRezrBNhpcXFmEx7ZN21EmO4QGPHU0Gh8k5IaUKgwhQi3Y1yIaScmn2sWMcYHhCsKKYFUyqSLqLKpuIZJFEoXmGeWngIr/6KTonzM+CbgNQ0Pn8XyQwduPEvkW8beEv2X8PYS/RyQ4iq+L5RdJg/vzEvk5in8Ok8GHS1lPpZVIP02wA2cEt92KNKdTsrKCfUvM0v+eG2bYjZrqoBC72Dp4vhplqkahVJ6nOJmqT6hZ8N/EHZfIXLLscotx0fMVx1tcsQTO7SJyhEC6qZefDxt6ZD/grbnMBkEc8YTQc2N8RbiFuvaLWKhJwMoDKhrFiRB5i3wEG9zGItOoT8fF639CqAQZbFXQCAr3i4+gLh6khLydiBSbtg8WXM6W7T9/+FB0pypA49jBtt/Wt7aQDVNkH5NhFKLlDKOyj8kwvDdAyxpGZX3DhjYiDPMlPNZOcTWWwUW8Ny7oHNAF/pxpg3fukMtd+v37P698ePX9dEod+zVWD5SWu8HClcLLmG+53L0H1y7u7l1++Otvd+5/fev6v99e/+EjOjqX49gee/ArHPvGHvomHPmSKdgzkvggy7DV5zwnq1zpylVQkpVnD1elgsQcrbpkoOYgbemTVSEbzYMq5elMVL1MlMsRzx5gVOkk/dl5k4GyIgDD7HbYw+8VIOSxQ8jSnHVTa3AS7gliQs1aWIoMNDfMJIPmDsNQEt8fYDKQKTxbZ28RExZNtpkejrkKNZp7ea8X5mYfdx61pAEhwitZXULKLrHuRYTnXl8ikhz7wl6Gfv34XPS0mRahvnjEMJsXfuapMHnHOyzg+MunnyApzUg+XPbhEktljly0arqRjUdj4cqPEVu9OUvwPhSbn/HhI3BcD05VGao34oupA0n1p/LCKeD+Yu+bFgMrJjHFgfUs5aV+u06Kgvjtf1gAhf5m0tDSPg+zT4BuJWKB/zJhpeHtG7dEiAuiczNHkOPY4/c9o+SJWdSmEymeRwkviwN6HUQiMQebix9bRITnLtEjkhydwt64ffgzUKR7tiadGnP/98L/kwq33Rb+U4XfU3vnzMH7BVJiF6QS/itKpZJUKkulQ1LpiHS0LJH3CuS1AnmrQF4qkHcK5JUCv/9q1I8X/gfZS/iQNikAAAA=").SplitTrim("[GO]")
        lSql.AddRange(sSqls)

        ' The insert goes last, so the version row exists only after every schema batch has run;
        ' an earlier failure rethrows and Connection ends with mErr 4.
        lSql.Add([SF]("Insert Into SystemInfo (SystemValue , SystemKey) Values ( '{0}','{1}')", oVer.SystemValue, oVer.SystemKey))
        Try
            For Each sTemp As String In lSql
                DbHelper.ExecuteNonQuery(sTemp, Nothing, oDB)
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub UpdateVer(ByVal oVer As Model.SystemInfo, ByVal oDB As ClownFish.DbContext)
        ' SF writes both values into the SQL text; if no row has this key, nothing is updated and
        ' no error is raised.
        Dim sSQL As String = [SF]("Update SystemInfo set SystemValue ='{0}' where SystemKey = '{1}'", oVer.SystemValue, oVer.SystemKey)
        DbHelper.ExecuteNonQuery(sSQL, Nothing, oDB, CommandKind.SqlTextWithParams)
    End Sub


    ''' <summary>
    ''' Returns this instance's own connection, so closing or disposing it changes what IsConnection
    ''' and DBClose see.
    ''' </summary>
    Public Function GetSQLConnect() As SqlConnection
        Return mSqlCon
    End Function

End Class
