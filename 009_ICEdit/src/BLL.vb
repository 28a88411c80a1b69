' Reads and writes the SystemInfo settings table and the administrator account through a ClownFish
' DbContext, which may point at Access or SQL Server. Each BLL instance takes its own context from
' DBFactory.GetClientDB in its constructor and releases it in Dispose, so one instance serves a
' batch of calls and should then be disposed. DBFactory's shared constructor configures ClownFish
' once. DBFactory's connectionString and IsAccess fields must be set before the first context is
' built. Settings are written as a zero byte followed by ASCII bytes, and GetDetial drops that
' first byte and stops at the next zero when reading them back.
Imports ClownFish
Imports DataTool

Public Class BLL
    Implements IDisposable

    Private mDB As ClownFish.DbContext
    Public Shared RecordImagePath As String = "RecordImage\"

#Region "IDisposable Support"
    Private disposedValue As Boolean ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeat calls do nothing. The context is only released when disposing
        ' is True, which is how the public Dispose calls it.
        If Not Me.disposedValue Then
            If disposing Then
                If Not mDB Is Nothing Then
                    mDB.Dispose()
                End If
                mDB = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' Visual Basic 添加此代码是为了正确实现可处置模式。

    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
    End Sub
#End Region

    Public Sub New()
        mDB = DBFactory.GetClientDB()
    End Sub

    ''' <summary>
    ''' Loads the account with UserID 1, from f_Operator when gIsPOSSoftware is set and from
    ''' UserList otherwise. In the first case the password column arrives as bytes in PasswordBytes
    ''' and DESArrToString turns it into text. Either way, callers receive the password in
    ''' UserPassword. If no row has UserID 1, lst(0) throws.
    ''' </summary>
    Public Function GetAdminUserDetial() As Model.UserDetial
        Dim sql As ClownFish.CPQuery
        If gIsPOSSoftware Then
            sql = ("select UserID,UserName,Password as PasswordBytes " & _
                "from f_Operator where UserID = ").AsCPQuery + ClownFish.CPQueryExtensions.AsQueryParameter(1)
        Else
            sql = ("select UserID,UserName,UserPassword " & _
                "from UserList where UserID = ").AsCPQuery + ClownFish.CPQueryExtensions.AsQueryParameter(1)
        End If
        Dim lst As List(Of Model.UserDetial) = ClownFish.DbHelper.FillList(Of Model.UserDetial)(sql, mDB)
        If gIsPOSSoftware Then
            lst(0).UserPassword = DataTool.DataCheck.DESArrToString(lst(0).PasswordBytes)
        End If
        Return lst(0)
    End Function

    Public Function GetDetial() As List(Of Model.SystemInfo)
        Dim sql As String
        Dim ltmp As Integer
        Dim sKeys As Text.StringBuilder

        ' Builds a quoted, comma separated key list of the four named keys plus ICSection0 to
        ' ICSection15, 20 keys in all. The loop leaves a trailing comma, which the length cut
        ' removes.
        sKeys = New Text.StringBuilder(100)
        sKeys.Append("'ICEditSave','ICPassword','ICWriteCount','POS_CardByte',")
        For ltmp = 0 To 15
            sKeys.Append(String.Format("'ICSection{0}',", ltmp))
        Next
        sKeys.Length = sKeys.Length - 1

        ' tmpCreated records whether the temporary table exists. The Finally block therefore drops
        ' it only when it was created, even if a later step throws.
        Dim tmpCreated As Boolean = False
        Try
            ' On Access the values are copied into a temporary table whose SystemValueByte column
            ' is binary(200) and read back from there. On SQL Server the CAST gives the same
            ' 200-byte column directly.
            If DBFactory.IsAccess Then
                sql = "Create table tmpSystemInfo(SystemKey nvarchar(30),SystemValueByte binary(200))"
                ClownFish.DbHelper.ExecuteNonQuery(sql.AsCPQuery, mDB)
                tmpCreated = True

                sql = String.Format("Insert into tmpSystemInfo(SystemKey,SystemValueByte) select SystemKey,SystemValue from SystemInfo Where SystemKey In ({0})", sKeys.ToString)
                ClownFish.DbHelper.ExecuteNonQuery(sql.AsCPQuery, mDB)

                sql = "Select [SystemKey],[SystemValueByte] from tmpSystemInfo"
            Else
                sql = String.Format("Select [SystemKey],CAST([SystemValue] as binary(200)) as [SystemValueByte] from SystemInfo Where SystemKey In ({0})", sKeys.ToString)
            End If
            Dim lst As List(Of Model.SystemInfo) = ClownFish.DbHelper.FillList(Of Model.SystemInfo)(sql.AsCPQuery, mDB)
            For Each item As Model.SystemInfo In lst
                Dim arr() As Byte
                Dim lLen As Integer = 0

                ' Byte 0 is skipped because InsertSystemInfo and UpdateSystemInfo store a leading
                ' zero byte, and the text runs from byte 1 up to the first zero. Example: bytes 00
                ' 41 42 00 give lLen 2 and the text AB. A value whose byte 1 is zero gives an
                ' empty string.
                arr = item.SystemValueByte
                For ltmp = 1 To 199
                    If arr(ltmp) = 0 Then Exit For
                    lLen = lLen + 1
                Next
                arr = DataTool.ModBytesExtensions.Copy(arr, 1, lLen)
                item.SystemValue = System.Text.Encoding.ASCII.GetString(arr)
            Next

            Return lst
        Finally
            If tmpCreated Then
                sql = "drop table tmpSystemInfo"
                ClownFish.DbHelper.ExecuteNonQuery(sql.AsCPQuery, mDB)
            End If
        End Try
    End Function

    Public Sub InsertSystemInfo(sKey As String, sValue As String)
        Dim sql1 As String

        ' The value is stored as a binary literal made of 0x00 followed by the ASCII bytes of
        ' sValue in hex, which gives the leading byte that GetDetial skips. Only the key is sent
        ' as a query parameter.
        sql1 = "0x00" & System.Text.Encoding.ASCII.GetBytes(sValue).ToHex

        ClownFish.DbHelper.ExecuteNonQuery(("Insert into SystemInfo(SystemKey,SystemValue) " & _
                           "values (").AsCPQuery + ClownFish.CPQueryExtensions.AsQueryParameter(sKey) + "," + sql1 + ")", mDB)
    End Sub

    Public Sub UpdateSystemInfo(sKey As String, sValue As String)
        Dim sql1 As String

        sql1 = "0x00" & System.Text.Encoding.ASCII.GetBytes(sValue).ToHex

        ClownFish.DbHelper.ExecuteNonQuery(("Update SystemInfo set SystemValue=" & sql1 & " Where SystemKey = ").AsCPQuery + ClownFish.CPQueryExtensions.AsQueryParameter(sKey), mDB)
    End Sub

    ''' <summary>
    ''' Copies every row of dt into dbo.&lt;sTableName&gt; with SqlBulkCopy over the connection of
    ''' mDB, so it applies to a SQL Server context.
    ''' </summary>
    Private Sub bulkCopy(sTableName As String, dt As DataTable)
        Try
            Dim sqlBC As New SqlClient.SqlBulkCopy(mDB.Connection)

            sqlBC.DestinationTableName = "dbo." & sTableName
            sqlBC.WriteToServer(dt)
            sqlBC.Close()
        Catch ex As Exception

        End Try
    End Sub

End Class

Public Class DBFactory

    Public Enum DBLogMode
        OnWindows
        OnSQLServer
    End Enum

    Public Shared connectionString As String

    Public Shared ReadOnly AccessPathFormat As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Persist Security Info=True"
    Public Shared IsAccess As Boolean

    ''' <summary>
    ''' Runs ConfigClownFish once, before any shared member of DBFactory is first used, so ClownFish
    ''' is set up before the first DbContext is built.
    ''' </summary>
    Shared Sub New()
        ConfigClownFish()
    End Sub

    Private Shared Sub ConfigClownFish()
        ClownFish.DbHelper.DefaultCommandKind = ClownFish.CommandKind.SqlTextNoParams
        ClownFish.DbContextDefaultSetting.AutoRetrieveOutputValues = True
        ClownFish.DbContextDefaultSetting.ListResultCapacity = 100

        ' 注册一些常见的数据库连接信息，如果有不常见的，就在生成DbContext对象时再指定连接字符串
        ClownFish.DbContext.RegisterDbConnectionInfo("SQLServer", "System.Data.SqlClient", "@", "server=(local);database=card3500;uid=sa;password=YOUR_PASSWORD;")
        ClownFish.DbContext.RegisterDbConnectionInfo("Access", "System.Data.OleDb", "@", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Persist Security Info=True")

        ' 启动性能助手
        ClownFish.Profiler.TryStartClownFishProfiler()


        ' 预编译同时禁止运行生成实体类（不然第一次操作某个表时还是会自动编译新的模型，但是不会生成右键菜单中的增删改查代码 ）
        ClownFish.BuildManager.CompileModelTypesSync(
                ClownFish.BuildManager.FindModelTypesFromCurrentApplication(
                    Function(t) t.Namespace = "ICEdit.Model"), True)

        ' 设置自动编译模型，满500个就自动编译
        ClownFish.BuildManager.StartAutoCompile(Function() ClownFish.BuildManager.RequestCount > 500)
    End Sub


    ''' <summary>
    ''' Returns a new context that the caller owns and must dispose. The registered name is chosen
    ''' from IsAccess, and the stored connectionString goes with it.
    ''' </summary>
    Public Shared Function GetClientDB() As ClownFish.DbContext
        If IsAccess Then
            Return New ClownFish.DbContext("Access", connectionString, False)
        Else
            Return New ClownFish.DbContext("SQLServer", connectionString, False)
        End If
    End Function

    ''' <summary>
    ''' Builds a SQL Server connection string with a 10-second connect timeout. The database entry
    ''' is the literal text {0}, which leaves a format slot in the returned string. OnWindows uses
    ''' integrated security and ignores sUserName and sPassword, while any other mode puts them in
    ''' uid and password.
    ''' </summary>
    Public Shared Function GetLoginValidate(lLogMode As DBLogMode, sUserName As String, sPassword As String, sServerPath As String) As String
        Dim builder As New SqlClient.SqlConnectionStringBuilder

        builder("Connect Timeout") = 10
        builder("server") = sServerPath
        builder("database") = "{0}"

        If lLogMode = DBLogMode.OnWindows Then
            builder("Integrated Security") = "SSPI"
            builder("Persist Security Info") = "true"
        Else
            builder("uid") = sUserName
            builder("password") = sPassword
        End If

        Return builder.ConnectionString
    End Function

End Class

Public Class DBDetial
    Public CheckType As Integer
    Public ServerIP As String
    Public DBName As String
    Public User As String
    Public Password As String
End Class
