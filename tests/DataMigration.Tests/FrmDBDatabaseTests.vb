' FrmDB's jobs drive WinForms message loops on the test thread: one test at a time in this assembly.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs FrmDB's conversion end to end. The Access side is an SQLite file with an .mdb name and the
''' server side is a SqlStandIn. Message boxes are answered through MessageBoxes.Answer, and results
''' are read back with plain queries.
''' </summary>
Public Class FrmDBDatabaseTests

    ''' <summary>Clicks a button of the form (clicks times in a row) and answers each message box "Yes"/"OK" as a
    ''' user would, pumping the message loop until that many boxes were shown; returns the boxes' texts.</summary>
    Private Shared Function Click(b As Button, Optional boxes As Integer = 1, Optional clicks As Integer = 1) As List(Of String)
        ' All the clicks run inside one Answer call. The stop condition counts the collected
        ' texts, so with boxes:=2 the call returns once the second box has been answered.
        Return MessageBoxes.Answer(Sub()
                                       For i = 1 To clicks
                                           b.PerformClick()
                                       Next
                                   End Sub, DialogResult.Yes, Function(texts) texts.Count >= boxes, 120)
    End Function

    Private Shared Function NewAccessFile(sql As String) As String
        ' The file has an .mdb name but is written through SqliteConnection. The whole sql string
        ' runs as one ExecuteNonQuery, so callers pass several statements separated by semicolons.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "frmdb-" & Guid.NewGuid().ToString("N") & ".mdb")
        Using c As New SqliteConnection("Data Source=" & file)
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return file
    End Function

    Private Shared Function RootFile(name As String) As String
        ' Walks up from the test binaries to the folder that holds CardSystem.slnx, then reads
        ' name relative to that folder.
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(dir, "CardSystem.slnx"))
            dir = IO.Path.GetDirectoryName(dir)
        End While
        Return IO.File.ReadAllText(IO.Path.Combine(dir, name))
    End Function

    ''' <summary>The README's sample Access database: the card database's tables and stubs/OleDb/Sample.sql.</summary>
    Private Shared Function SampleAccessFile(Optional extra As String = "") As String
        ' Removes every line consisting only of GO, in any case, so the SQL Server script can run
        ' as one command. The sample rows and extra are then appended.
        Return NewAccessFile(Regex.Replace(RootFile("Database/Card3500.sql"), "^\s*GO\s*$", "", RegexOptions.Multiline Or RegexOptions.IgnoreCase) &
                             RootFile("stubs/OleDb/Sample.sql") & extra)
    End Function

    ''' <summary>Database version 20170 as the card system stores it in SystemInfo: a 0 byte, then the digits.</summary>
    Private Const SqlVersion = "INSERT INTO SystemInfo (SystemKey, SystemValue) VALUES ('DataBaseVer', 0x003230313730)"
    ''' <summary>The same in Access (Jet text holds those bytes as UTF-16 code units).</summary>
    Private Const AccessVersion = "INSERT INTO SystemInfo (SystemKey, SystemValue) VALUES ('DataBaseVer', char(12800, 12592, 12343));"

    Private Shared Sub Execute(s As SqlStandIn, sql As String)
        Using c As New SqlConnection(s.ConnectionString())
            c.Open()
            Call New SqlCommand(sql, c).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The first entry is the comma-joined column names, followed by one comma-joined line per row
    ''' using ToString. An empty table yields only the header, for example
    ''' {"PersonnelID,DepartmentID,PImage,PName"}.
    ''' </summary>
    Private Shared Function Query(s As SqlStandIn, sql As String) As List(Of String)
        Dim rows As New List(Of String)
        Using c As New SqlConnection(s.ConnectionString())
            c.Open()
            Using r = New SqlCommand(sql, c).ExecuteReader()
                rows.Add(String.Join(",", Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i))))
                While r.Read()
                    rows.Add(String.Join(",", Enumerable.Range(0, r.FieldCount).Select(Function(i) r(i).ToString())))
                End While
            End Using
        End Using
        Return rows
    End Function

    Private Shared Function Form(s As SqlStandIn, access As String) As FrmDB
        Dim f As New FrmDB
        f.Show()
        f.TxtAccessPath.Text = access
        f.TxtSQLPath.Text = s.Server
        f.TxtDataBaseName.Text = "Card3500"
        f.TxtDBUser.Text = s.User
        f.TxtDBPassword.Text = s.Password
        Return f
    End Function

    <Fact>
    Public Sub AccessConnectionTestReadsCardListOrReportsMissingFile()
        Dim file = NewAccessFile("CREATE TABLE CardList (CardID int); INSERT INTO CardList VALUES (7);")
        Try
            Using f As New FrmDB
                f.Show()
                f.TxtAccessPath.Text = file
                ' One box confirms the connection. Appending ".missing" to the path then gives one
                ' box that starts with the failure text and carries the exception's "Could not
                ' find file" message.
                Assert.Equal({"连接数据库完毕！"}, Click(f.ButConnect))
                f.TxtAccessPath.Text = file & ".missing"
                Dim texts = Click(f.ButConnect)
                Assert.StartsWith("连接数据库失败！", texts.Single())
                Assert.Contains("Could not find file", texts.Single())
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ConversionCopiesRowsWithNewKeysAndRewrittenReferences()
        Dim file = SampleAccessFile(AccessVersion)
        Try
            Using s = SqlStandIn.Start(), f = Form(s, file)
                Execute(s, SqlVersion)
                ' Both boxes are answered Yes. The last one carries the completion text.
                Dim texts = Click(f.BuTransform, boxes:=2)
                Assert.Equal("数据转换完毕！", texts.Last())
                Assert.Contains("正在导入表：Personnel", f.TxtLog.Text)
                ' Access departments 1, 5 (under 1), 9 (under 5): row 1 is kept, the others get the next keys.
                Assert.Equal({"DeptID,ParentID,DeptName", "1,0,公司", "2,1,工程部", "3,2,工程一组"}, Query(s, "Select * From Department Order By DeptID"))
                ' Persons now point at the new department keys 3 and 2, which shows that
                ' references are rewritten along with the keys.
                Assert.Equal({"PersonnelID,DepartmentID,PImage,PName", "1,3,1,张三", "2,2,0,李四"}, Query(s, "Select * From Personnel Order By PersonnelID"))
                ' Cards keep their numbers and reference the new PersonnelIDs 1 and 2.
                Assert.Equal({"CardNo,PersonnelID", "00012345,1", "00012346,2"}, Query(s, "Select CardNo,PersonnelID From CardList Order By CardNo"))
                Assert.Equal({"LctnID,ParentID,LctnName", "1,0,区域", "2,1,一楼"}, Query(s, "Select * From Location Order By LctnID"))
                Assert.Equal({"UserID,EquptID", "2,1"}, Query(s, "Select * From UserDoor"))
                Assert.Equal({"EmplOfEquptID,PersonnelID,EquptID", "1,1,1", "2,2,1"}, Query(s, "Select * From EmplOfEqupt Order By EmplOfEquptID"))
                ' RTrim removes trailing spaces, so only the stored company name is compared.
                Assert.Equal({"SystemKey,SystemValue", "CompanyName,示例公司"}, Query(s, "Select SystemKey,RTrim(SystemValue) As SystemValue From SystemInfo Where SystemKey = 'CompanyName'"))
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>A table the server refuses (a unique index the Access rows break), keyed or copied as it is:
    ''' the log says so and the conversion stops there, as after a stop.</summary>
    <Theory>
    <InlineData("Personnel (PName)", "INSERT INTO Personnel (PersonnelID, DepartmentID, PImage, PName) VALUES (12, 5, 0, '李四');")>
    <InlineData("CardList (CardNo)", "INSERT INTO CardList (CardID, CardNo, PersonnelID) VALUES (3, '00012346', 11);")>
    Public Sub ConversionStopsAtATableThatCannotBeCopied(sIndex As String, sAccessRow As String)
        ' Each case adds an Access row that breaks the unique index created on the server. One
        ' case repeats an existing PName and the other repeats card 00012346.
        Dim file = SampleAccessFile(AccessVersion & sAccessRow)
        Try
            Using s = SqlStandIn.Start(), f = Form(s, file)
                Execute(s, SqlVersion)
                Execute(s, "CREATE UNIQUE INDEX OnlyOnce ON " & sIndex)
                Dim texts = Click(f.BuTransform, boxes:=2)
                Assert.Equal("数据转换完毕！", texts.Last())
                ' Even after the failure the completion box still comes last. The log shows the
                ' failed import.
                Assert.Contains("导入数据库失败", f.TxtLog.Text)
                ' EmplOfEqupt holds only its header, which shows the copy stopped before that
                ' table.
                Assert.Equal({"EmplOfEquptID,PersonnelID,EquptID"}, Query(s, "Select * From EmplOfEqupt"))
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub StopEndsTheConversionAfterTheCurrentStepAndDropsTheTemporaryColumns()
        Dim file = SampleAccessFile()
        Try
            Using s = SqlStandIn.Start(), f = Form(s, file)
                ' The second click comes before the worker's first step can run: only the users are copied.
                Dim texts = Click(f.BuTransform, boxes:=2, clicks:=2)
                Assert.Equal("数据转换完毕！", texts.Last())
                ' Users 1 and 2 arrive, but Personnel stays empty. Afterwards the button is
                ' enabled again and shows its idle caption.
                Assert.Equal({"UserID,UserName,UserPassword", "1,admin,1234", "2,operator,456"}, Query(s, "Select * From UserList Order By UserID"))
                Assert.Equal({"PersonnelID,DepartmentID,PImage,PName"}, Query(s, "Select * From Personnel"))
                Assert.True(f.BuTransform.Enabled)
                Assert.Equal("转换", f.BuTransform.Text)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ConversionRefusesDatabasesOfDifferentVersions()
        Dim file = SampleAccessFile()
        Try
            Using s = SqlStandIn.Start(), f = Form(s, file)
                Execute(s, SqlVersion)
                Dim texts = Click(f.BuTransform, boxes:=2)
                ' Only the server has a version row here, so the versions differ and the
                ' conversion is refused.
                Assert.Equal("两种数据库的版本不同，请使用门禁软件分别登陆一次两种数据库。", texts.Last())
                ' The worker drops the SystemValueByte columns it added on both sides, then closes the connections.
                Dim access = CType(GetType(FrmDB).GetField("mDBAccess", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Data.Common.DbConnection)
                Dim sw = Stopwatch.StartNew()
                While access.State <> Data.ConnectionState.Closed AndAlso sw.Elapsed.TotalSeconds < 30
                    Application.DoEvents()
                End While
                ' A query with 1 = 0 returns only the column names. Two names mean the
                ' SystemValueByte column was dropped on the server.
                Assert.Equal({"SystemKey,SystemValue"}, Query(s, "Select * From SystemInfo Where 1 = 0"))
                Assert.Equal({"UserID,UserName,UserPassword", "1,admin,1234"}, Query(s, "Select * From UserList"))
                Using c As New SqliteConnection("Data Source=" & file)
                    c.Open()
                    ' The SQLite file's SystemInfo also has two columns again, so the Access side
                    ' lost its added column too.
                    Assert.Equal(2, c.GetSchema("Columns", {Nothing, Nothing, "SystemInfo"}).Rows.Count)
                End Using
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ConversionWithAMissingAccessFileReportsItAndUnlocksTheForm()
        Using s = SqlStandIn.Start(), f = Form(s, IO.Path.Combine(IO.Path.GetTempPath(), "missing.mdb"))
            Dim texts = Click(f.BuTransform, boxes:=2)
            ' The error box carries the exception's message. The loop then waits up to 30 s for
            ' the button caption to return to idle before checking that ButConnect is enabled
            ' again.
            Assert.StartsWith("连接数据库时发生错误！", texts.Last())
            Assert.Contains("Could not find file", texts.Last())
            Dim sw = Stopwatch.StartNew()
            While f.BuTransform.Text <> "转换" AndAlso sw.Elapsed.TotalSeconds < 30
                Application.DoEvents()
            End While
            Assert.True(f.ButConnect.Enabled)
        End Using
    End Sub
End Class
