' Stand-in for Microsoft SQL Server: runs the T-SQL of one connection on SQLite (Mono.Data.Sqlite), one file
' <name>.db per database in the data folder. T-SQL forms are translated where SQLite differs (SqlTranslate.vb).
' Stored procedures are kept in the table __procedures(name, params, body) of their database and run as batches.
Imports System.Data

Public Class SqlEngine
    Public Database As String = "master"
    Private mConn As SqliteConnection
    Private mFmtOnly As Boolean
    Private mBrowse As Boolean
    Private mInTran As Boolean

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(FnBinary))
        SqliteFunction.RegisterFunction(GetType(FnNChar))
        SqliteFunction.RegisterFunction(GetType(FnGetDate))
    End Sub

    Private Shared ReadOnly CreateLock As New Object

    ''' <summary>Opens a database; a missing Card3500 is created from the schema file. Returns an error text or Nothing.</summary>
    Public Function Use(db As String) As String
        Dim file As String
        SyncLock CreateLock
            file = DatabaseFile(db)
            If file Is Nothing Then
                If db.Equals("master", StringComparison.OrdinalIgnoreCase) Then
                    file = Path.Combine(Program.DataDir, "master.db")
                ElseIf db.Equals(Path.GetFileNameWithoutExtension(Program.SchemaFile), StringComparison.OrdinalIgnoreCase) Then
                    file = Path.Combine(Program.DataDir, db & ".db")
                    Dim e As New SqlEngine
                    e.Open(file, db)
                    For Each part In System.Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(Program.SchemaFile), "^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        Dim w As New TdsWriter
                        e.RunBatch(part, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), w, False)
                        If w.Errors <> "" Then Console.Error.WriteLine("schema: " & w.Errors)
                    Next
                    e.Close()
                Else
                    Return "Cannot open database """ & db & """ requested by the login. The login failed."
                End If
            End If
        End SyncLock
        Close()
        Open(file, Path.GetFileNameWithoutExtension(file))
        Return Nothing
    End Function

    Public Shared Function DatabaseFile(db As String) As String
        For Each f In Directory.GetFiles(Program.DataDir, "*.db")
            If Path.GetFileNameWithoutExtension(f).Equals(db, StringComparison.OrdinalIgnoreCase) Then Return f
        Next
        Return Nothing
    End Function

    Private Sub Open(file As String, name As String)
        mConn = New SqliteConnection("Data Source=" & file & ";Version=3;")
        mConn.Open()
        Exec("PRAGMA busy_timeout=10000")
        Exec("CREATE TABLE IF NOT EXISTS __procedures(name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT)")
        Database = name
        mInTran = False
    End Sub

    Public Sub Reset(loginDb As String)
        If mInTran Then Exec("ROLLBACK")
        mFmtOnly = False
        mBrowse = False
        If Not Database.Equals(loginDb, StringComparison.OrdinalIgnoreCase) Then
            Use(loginDb)
            Return
        End If
        Dim temps As New List(Of String)
        Using cmd = mConn.CreateCommand()
            cmd.CommandText = "SELECT name FROM sqlite_temp_master WHERE type = 'table'"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    temps.Add(r.GetString(0))
                End While
            End Using
        End Using
        For Each t In temps
            Exec("DROP TABLE temp.""" & t.Replace("""", """""") & """")
        Next
    End Sub

    Public Sub Close()
        If mConn IsNot Nothing Then mConn.Dispose()
        mConn = Nothing
    End Sub

    Public Function Exec(sql As String) As Integer
        If sql = "BEGIN" Then mInTran = True
        If sql = "COMMIT" OrElse sql = "ROLLBACK" Then
            ' COMMIT or ROLLBACK with no open transaction does nothing here, while SQL Server
            ' raises error 3902 for COMMIT and 3903 for ROLLBACK.
            If Not mInTran Then Return 0
            mInTran = False
        End If
        Using cmd = mConn.CreateCommand()
            cmd.CommandText = sql
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function Scalar(sql As String, ps As Dictionary(Of String, Object)) As Object
        Using cmd = NewCommand(sql, ps)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function NewCommand(sql As String, ps As Dictionary(Of String, Object)) As SqliteCommand
        Dim cmd = mConn.CreateCommand()
        cmd.CommandText = sql
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(sql, "@\w+")
            If ps.ContainsKey(m.Value) AndAlso Not cmd.Parameters.Contains(m.Value) Then
                cmd.Parameters.Add(New SqliteParameter(m.Value, ToSqlite(ps(m.Value))))
            End If
        Next
        Return cmd
    End Function

    Friend Shared Function ToSqlite(v As Object) As Object
        If TypeOf v Is DateTime Then Return CDate(v).ToString(If(CDate(v).Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), Globalization.CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal Then Return CDbl(v)
        Return v
    End Function

    ''' <summary>Runs a batch: each statement's results, row counts and errors go to the writer. The last token is a DONE.</summary>
    Public Sub RunBatch(sql As String, ps As Dictionary(Of String, Object), w As TdsWriter, inProc As Boolean)
        ' Stepping over sqlite_master makes this connection see tables that other sessions altered since.
        If Not inProc Then Exec("SELECT 1 FROM sqlite_master LIMIT 1")
        Dim stmts = SqlTranslate.Split(SqlTranslate.Tokenize(sql))
        Dim doneToken = If(inProc, &HFF, &HFD)
        If Not RunStatements(stmts, ps, w, doneToken) Then Return
        If Not w.EndsWithDone(doneToken) Then
            w.Done(If(inProc, 1, 0), 0, 0, doneToken)
        ElseIf Not inProc Then
            w.ClearMoreBit()
        End If
    End Sub

    Private Function RunStatements(stmts As List(Of List(Of Tok)), ps As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer) As Boolean
        For Each s In stmts
            ' The first failing statement ends the batch, and nothing after it runs; SQL Server
            ' goes on to the next statement after a statement-level error such as a duplicate key,
            ' unless XACT_ABORT is on.
            Try
                Statement(s, ps, w, doneToken)
            Catch ex As HandledError
                Return False
            Catch ex As SqlError
                w.Err(ex.Number, 16, ex.Message)
                w.Done(2, 0, 0, doneToken)
                Return False
            Catch ex As Exception
                Dim msg = ex.Message.Replace("SQLite error" & vbLf, "").Replace("SQLite error" & vbCrLf, "")
                ' Every other SQLite error gets 102, SQL Server's number for incorrect syntax,
                ' whatever its cause.
                Dim num = If(TypeOf ex Is SqliteException, 102, 50000)
                If msg.StartsWith("no such table: ") Then num = 208 : msg = "Invalid object name '" & msg.Substring(15) & "'."
                If msg.StartsWith("no such column: ") Then num = 207 : msg = "Invalid column name '" & msg.Substring(16) & "'."
                ' Every UNIQUE failure, whether from a primary key, a unique constraint or a
                ' unique index, becomes 2627 with primary-key wording; SQL Server gives 2601 for a
                ' unique index and names the constraint and the table.
                If msg.Contains("UNIQUE constraint failed") Then num = 2627 : msg = "Violation of PRIMARY KEY constraint. Cannot insert duplicate key (" & msg & ")."
                w.Err(num, 16, msg)
                w.Done(2, 0, 0, doneToken)
                Return False
            End Try
        Next
        Return True
    End Function

    Private Sub Statement(s As List(Of Tok), ps As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer)
        ' A batch that starts with a procedure's name runs it.
        If (s(0).Kind = "w"c OrElse s(0).Kind = "q"c) AndAlso Not SqlTranslate.Starters.Contains(s(0).Upper) AndAlso s(0).Upper <> "WITH" Then
            s.Insert(0, New Tok With {.Kind = "w"c, .Text = "EXEC"})
        End If
        Dim k = s(0).Upper
        Dim k2 = If(s.Count > 1, s(1).Upper, "")
        Select Case k
            Case "USE"
                Dim old = Database
                Dim err = Use(s(1).Text)
                If err IsNot Nothing Then Throw New SqlError(911, "Database '" & s(1).Text & "' does not exist.")
                w.EnvDatabase(Database, old)
                Return
            Case "SET"
                Select Case k2
                    ' Any other SET, including SET NOCOUNT ON and a variable assignment SET @v =
                    ' ..., is accepted and changes nothing, so row counts are sent even where SQL
                    ' Server would leave them out.
                    Case "FMTONLY" : mFmtOnly = s(2).Upper = "ON"
                    Case "NO_BROWSETABLE" : mBrowse = s(2).Upper = "ON"
                End Select
                Return
            Case "IF"
                Dim bodyAt = SqlTranslate.IfBodyStart(s)
                Dim elseAt = SqlTranslate.FindTop(s, "ELSE", bodyAt)
                Dim cond = SqlTranslate.Emit(s.GetRange(1, bodyAt - 1), Me)
                Dim yes = CLng(Scalar("SELECT CASE WHEN " & cond & " THEN 1 ELSE 0 END", ps)) = 1
                Dim body = If(yes, s.GetRange(bodyAt, If(elseAt < 0, s.Count, elseAt) - bodyAt), If(elseAt < 0, Nothing, s.GetRange(elseAt + 1, s.Count - elseAt - 1)))
                If body Is Nothing OrElse body.Count = 0 Then Return
                If body(0).Upper = "BEGIN" AndAlso body.Count > 1 AndAlso body(1).Upper <> "TRAN" AndAlso body(1).Upper <> "TRANSACTION" Then body = body.GetRange(1, body.Count - 2)
                If Not RunStatements(SqlTranslate.Split(body), ps, w, doneToken) Then Throw New HandledError
                Return
            Case "BEGIN"
                ' A BEGIN TRAN inside an open transaction reaches SQLite, which fails because it
                ' cannot start a transaction within a transaction; SQL Server nests it, counts it
                ' in @@TRANCOUNT and commits only at the outermost COMMIT.
                If k2 = "TRAN" OrElse k2 = "TRANSACTION" Then Exec("BEGIN") : Return
                If Not RunStatements(SqlTranslate.Split(s.GetRange(1, s.Count - 2)), ps, w, doneToken) Then Throw New HandledError
                Return
            Case "COMMIT", "ROLLBACK"
                Exec(k)
                Return
            Case "EXEC", "EXECUTE"
                Dim i = 1
                Dim name = ""
                While i < s.Count AndAlso (s(i).Kind = "w"c OrElse s(i).Kind = "q"c OrElse s(i).Text = ".") AndAlso Not (i > 1 AndAlso s(i - 1).Kind <> "o"c AndAlso s(i).Kind <> "o"c)
                    If s(i).Text <> "." Then name = s(i).Text
                    i += 1
                End While
                Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                Dim n = 0
                For Each a In SqlTranslate.SplitTop(s.GetRange(i, s.Count - i), ",")
                    If a.Count = 0 Then Continue For
                    Dim key = "@" & n, expr = a
                    If a.Count > 2 AndAlso a(0).Kind = "p"c AndAlso a(1).Text = "=" Then key = a(0).Text : expr = a.GetRange(2, a.Count - 2)
                    args(key) = Scalar("SELECT " & SqlTranslate.Emit(expr, Me), ps)
                    n += 1
                Next
                RunProcedure(name, args, w)
                Return
            Case "CREATE"
                If k2 = "PROCEDURE" OrElse k2 = "PROC" Then CreateProcedure(s) : Return
                If k2 = "DATABASE" Then
                    SyncLock CreateLock
                        If DatabaseFile(s(2).Text) IsNot Nothing Then Throw New SqlError(1801, "Database '" & s(2).Text & "' already exists.")
                        Using c As New SqliteConnection("Data Source=" & Path.Combine(Program.DataDir, s(2).Text & ".db") & ";Version=3;")
                            c.Open()
                        End Using
                    End SyncLock
                    Return
                End If
            Case "DROP"
                If k2 = "PROCEDURE" OrElse k2 = "PROC" Then
                    ' Dropping a procedure that does not exist succeeds silently here, while SQL
                    ' Server raises error 3701.
                    Scalar("DELETE FROM __procedures WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", s(2).Text}})
                    Return
                End If
            Case "ALTER"
                If SqlTranslate.AlterTable(s, Me) Then Return
            Case "INSERT"
                If k2 = "BULK" Then
                    ' SqlBulkCopy: the rows follow in a BulkLoad message.
                    Dim target = s.FindIndex(2, Function(t) t.Text = "(") - 1
                    BulkTable = s(target).Text
                    w.Done(0, 0, 0, doneToken)
                    Return
                End If
        End Select
        Dim sql = SqlTranslate.Translate(s, Me)
        If sql = "" Then Return
        Dim curCmd = 0
        Select Case k
            Case "SELECT" : curCmd = &HC1
            Case "INSERT" : curCmd = &HC3
            Case "UPDATE" : curCmd = &HC5
            Case "DELETE" : curCmd = &HC4
        End Select
        If mFmtOnly AndAlso curCmd <> &HC1 Then Return
        Using cmd = NewCommand(sql, ps)
            If curCmd = &HC1 AndAlso SqlTranslate.FindTop(s, "INTO", 0) < 0 Then
                Using r = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then
                            Dim cols As List(Of Column) = Nothing
                            Dim rows As New List(Of Object())
                            ReadResult(r, cols, rows)
                            w.Result(cols, rows, mBrowse)
                            w.Done(&H11, curCmd, rows.Count, doneToken)
                        End If
                    Loop While r.NextResult()
                End Using
            Else
                Dim n = cmd.ExecuteNonQuery()
                w.Done(If(curCmd <> 0 AndAlso curCmd <> &HC1, &H11, 1), curCmd, Math.Max(n, 0), doneToken)
            End If
        End Using
    End Sub

    Private Sub ReadResult(r As SqliteDataReader, ByRef cols As List(Of Column), rows As List(Of Object()))
        Dim n = r.FieldCount
        Dim declared(n - 1) As String
        cols = New List(Of Column)
        Dim schema As DataTable = Nothing
        If mBrowse OrElse mFmtOnly Then
            Try
                schema = r.GetSchemaTable()
            Catch ex As Exception
            End Try
        End If
        For i = 0 To n - 1
            declared(i) = If(r.GetDataTypeName(i), "")
            declared(i) = If(declared(i) = "integer", "bigint", declared(i).ToLowerInvariant().Replace("""", ""))
            ' An expression without an alias has no name in SQL Server.
            Dim name = r.GetName(i)
            Dim c As New Column With {.Name = If(System.Text.RegularExpressions.Regex.IsMatch(name, "^[\p{L}_#@$][\p{L}\p{N}_#@$]*$"), name, "")}
            If schema IsNot Nothing Then
                Dim sr = schema.Rows(i)
                If Not IsDBNull(sr("BaseTableName")) AndAlso CStr(sr("BaseTableName")) <> "" Then
                    c.BaseTable = CStr(sr("BaseTableName"))
                    c.BaseColumn = CStr(sr("BaseColumnName"))
                    c.IsKey = CBool(sr("IsKey"))
                    c.Identity = CBool(sr("IsAutoIncrement"))
                    c.NotNull = Not CBool(sr("AllowDBNull")) OrElse c.IsKey
                End If
            End If
            cols.Add(c)
        Next
        If Not mFmtOnly Then
            While r.Read()
                Dim row(n - 1) As Object
                For i = 0 To n - 1
                    Try
                        row(i) = r.GetValue(i)
                    Catch ex As Exception
                        Dim d As DateTime
                        row(i) = If(DateTime.TryParse(r.GetString(i), d), CObj(d), DBNull.Value)
                    End Try
                Next
                rows.Add(row)
            End While
        End If
        For i = 0 To n - 1
            Dim col = i
            SetType(cols(i), declared(i), rows.Select(Function(row) row(col)))
            ' SQLite keeps any value in any column: one that doesn't fit the column's type is sent as NULL.
            For Each row In rows
                If row(i) Is Nothing OrElse TypeOf row(i) Is DBNull Then Continue For
                Try
                    Select Case cols(i).Code
                        Case &H26 : row(i) = If(TypeOf row(i) Is Boolean, If(CBool(row(i)), 1L, 0L), Convert.ToInt64(row(i), Globalization.CultureInfo.InvariantCulture))
                        Case &H68 : row(i) = Convert.ToBoolean(row(i), Globalization.CultureInfo.InvariantCulture)
                        Case &H6D : row(i) = Convert.ToDouble(row(i), Globalization.CultureInfo.InvariantCulture)
                        Case &H6F : row(i) = Convert.ToDateTime(row(i), Globalization.CultureInfo.InvariantCulture)
                    End Select
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                    row(i) = DBNull.Value
                End Try
            Next
        Next
    End Sub

    Private Shared Sub SetType(c As Column, decl As String, values As IEnumerable(Of Object))
        Dim vals = values.Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
        If decl = "" Then
            If vals.Count > 0 AndAlso vals.All(Function(v) TypeOf v Is String AndAlso System.Text.RegularExpressions.Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")) Then
                decl = "datetime"
            ElseIf vals.Any(Function(v) TypeOf v Is String) Then
                decl = "nvarchar"
            ElseIf vals.Any(Function(v) TypeOf v Is Byte()) Then
                decl = "varbinary"
            ElseIf vals.Any(Function(v) TypeOf v Is Double OrElse TypeOf v Is Decimal) Then
                decl = "float"
            ElseIf vals.Any(Function(v) TypeOf v Is DateTime) Then
                decl = "datetime"
            ElseIf vals.Any(Function(v) TypeOf v Is Boolean) Then
                decl = "bit"
            ElseIf vals.Any(Function(v) CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then
                decl = "bigint"
            Else
                decl = "int"
            End If
        End If
        If decl.Contains("bigint") Then
            c.Code = &H26 : c.Length = 8
        ElseIf decl.Contains("tinyint") Then
            c.Code = &H26 : c.Length = 1
        ElseIf decl.Contains("smallint") Then
            c.Code = &H26 : c.Length = 2
        ElseIf decl.Contains("int") Then
            c.Code = &H26 : c.Length = 4
        ElseIf decl.StartsWith("bit") OrElse decl.StartsWith("bool") Then
            c.Code = &H68 : c.Length = 1
        ElseIf decl.Contains("float") OrElse decl.Contains("real") OrElse decl.Contains("doub") OrElse decl.Contains("money") OrElse decl.Contains("dec") OrElse decl.Contains("num") Then
            c.Code = &H6D : c.Length = 8
        ElseIf decl.Contains("date") OrElse decl.Contains("time") Then
            c.Code = &H6F : c.Length = 8
        ElseIf decl.Contains("binary") OrElse decl.Contains("image") OrElse decl.Contains("blob") Then
            c.Code = &HA5
            c.Length = If(vals.Any(Function(v) AsBytes(v).Length > 8000), &HFFFF, 8000)
        Else
            c.Code = &HE7
            c.Length = If(vals.Any(Function(v) AsText(v).Length > 4000), &HFFFF, 8000)
        End If
    End Sub

    Public Shared Function AsText(v As Object) As String
        If TypeOf v Is Byte() Then
            ' Bytes stored in a text column read as SQL Server converts binary to nvarchar: UTF-16LE, an odd byte padded.
            Dim b = CType(v, Byte())
            If b.Length Mod 2 = 1 Then Array.Resize(b, b.Length + 1)
            Return Encoding.Unicode.GetString(b)
        End If
        If TypeOf v Is DateTime Then Return CStr(ToSqlite(v))
        If TypeOf v Is Double Then Return CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture)
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function AsBytes(v As Object) As Byte()
        If TypeOf v Is Byte() Then Return CType(v, Byte())
        If TypeOf v Is String Then Return Encoding.Unicode.GetBytes(CStr(v))
        If TypeOf v Is Long OrElse TypeOf v Is Integer Then
            ' A Long and an Integer alike become the 4 big-endian bytes of an Integer; for
            ' example, 1 gives 00 00 00 01 on a little-endian machine, as SQL Server converts an
            ' int, but SQL Server converts a bigint to 8 bytes.
            Dim b = BitConverter.GetBytes(CInt(v))
            Array.Reverse(b)
            Return b
        End If
        Return Encoding.Unicode.GetBytes(AsText(v))
    End Function

    '==== stored procedures

    Private Sub CreateProcedure(s As List(Of Tok))
        Dim asAt = SqlTranslate.FindTop(s, "AS", 3)
        Dim ps = SqlTranslate.Emit(s.GetRange(3, asAt - 3), Nothing)
        Dim bodyToks = s.GetRange(asAt + 1, s.Count - asAt - 1)
        Dim body = SqlTranslate.Source(bodyToks)
        ' INSERT OR REPLACE lets CREATE PROCEDURE overwrite a procedure of the same name, where
        ' SQL Server raises error 2714.
        Scalar("INSERT OR REPLACE INTO __procedures(name, params, body) VALUES (@n, @p, @b)",
               New Dictionary(Of String, Object) From {{"@n", s(2).Text}, {"@p", ps}, {"@b", body}})
    End Sub

    ''' <summary>Runs a stored procedure of __procedures with its parameters: named ones, or positional ones keyed @0, @1 ...</summary>
    Public Sub RunProcedure(name As String, args As Dictionary(Of String, Object), w As TdsWriter)
        If name.StartsWith("sp_tablecollations", StringComparison.OrdinalIgnoreCase) OrElse name.EndsWith("sp_tablecollations_100", StringComparison.OrdinalIgnoreCase) Then
            TableCollations(CStr(args("@0")), w)
            Return
        End If
        Dim params As String = Nothing, body As String = Nothing
        Using cmd = NewCommand("SELECT params, body FROM __procedures WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name.Replace("dbo.", "")}})
            Using r = cmd.ExecuteReader()
                If r.Read() Then params = r.GetString(0) : body = r.GetString(1)
            End Using
        End Using
        If body Is Nothing Then
            w.Err(2812, 16, "Could not find stored procedure '" & name & "'.")
            w.Done(2, 0, 0, &HFF)
            Return
        End If
        Dim ps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim n = 0
        For Each decl In SqlTranslate.SplitTop(SqlTranslate.Tokenize(params), ",")
            If decl.Count = 0 Then Continue For
            Dim pname = decl(0).Text
            Dim eq = decl.FindIndex(Function(t) t.Text = "=")
            If args.ContainsKey(pname) Then
                ps(pname) = args(pname)
            ElseIf args.ContainsKey("@" & n) Then
                ps(pname) = args("@" & n)
            Else
                ' A parameter with no argument and no default gets NULL, and arguments that match
                ' no parameter are ignored; SQL Server raises error 201 for the first case and
                ' 8144 for the second.
                ps(pname) = If(eq < 0, DBNull.Value, Scalar("SELECT " & SqlTranslate.Emit(decl.GetRange(eq + 1, decl.Count - eq - 1), Me), ps))
            End If
            n += 1
        Next
        RunBatch(body, ps, w, True)
    End Sub

    ''' <summary>sp_tablecollations_100, which SqlBulkCopy asks for: each column's id, name and collation.</summary>
    Private Sub TableCollations(table As String, w As TdsWriter)
        table = table.Replace("[", "").Replace("]", "")
        table = table.Substring(table.LastIndexOf("."c) + 1)
        Dim cols As New List(Of Column) From {
            New Column With {.Name = "colid", .Code = &H26, .Length = 4},
            New Column With {.Name = "name", .Code = &HE7, .Length = 256},
            New Column With {.Name = "tds_collation_100", .Code = &HA5, .Length = 5},
            New Column With {.Name = "collation_name", .Code = &HE7, .Length = 256}}
        Dim rows As New List(Of Object())
        Using cmd = mConn.CreateCommand()
            cmd.CommandText = "PRAGMA table_info(""" & table.Replace("""", "") & """)"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim isText = Not r.GetString(2).ToLowerInvariant().Contains("binary") AndAlso (r.GetString(2).ToLowerInvariant().Contains("char") OrElse r.GetString(2).ToLowerInvariant().Contains("text"))
                    rows.Add({CLng(r.GetInt32(0) + 1), r.GetString(1), If(isText, CObj(TdsWriter.Collation), DBNull.Value), If(isText, CObj("SQL_Latin1_General_CP1_CI_AS"), DBNull.Value)})
                End While
            End Using
        End Using
        w.Result(cols, rows, False)
        w.Done(&H11, &HC1, rows.Count, &HFF)
    End Sub

    '==== bulk load (SqlBulkCopy: "insert bulk T (...)" then a BulkLoad message)

    Public BulkTable As String

    Public Sub BulkLoad(r As TdsReader, w As TdsWriter)
        Dim names As New List(Of String), types As New List(Of TdsType)
        Dim count = 0
        Try
            Exec("SAVEPOINT bulk")
            Dim insert As SqliteCommand = Nothing
            While r.Pos < r.Data.Length
                Dim token = r.Byte()
                Select Case token
                    Case &H81
                        Dim n = r.UShort()
                        For i = 0 To n - 1
                            r.Int() : r.UShort()
                            Dim t = r.TypeInfo()
                            If t.Code = &H22 OrElse t.Code = &H23 OrElse t.Code = &H63 Then r.Str(r.UShort())
                            types.Add(t)
                            names.Add(r.Str(r.Byte()))
                        Next
                        insert = mConn.CreateCommand()
                        insert.CommandText = "INSERT INTO """ & BulkTable & """(" & String.Join(",", names.Select(Function(x) """" & x & """")) & ") VALUES (" &
                            String.Join(",", names.Select(Function(x, i) "@p" & i)) & ")"
                    Case &HD1
                        insert.Parameters.Clear()
                        For i = 0 To names.Count - 1
                            Dim v = r.Value(types(i))
                            insert.Parameters.Add(New SqliteParameter("@p" & i, ToSqlite(v)))
                        Next
                        insert.ExecuteNonQuery()
                        count += 1
                    Case Else
                        Exit While
                End Select
            End While
            Exec("RELEASE bulk")
            w.Done(&H10, &HC3, count)
        Catch ex As Exception
            Exec("ROLLBACK TO bulk")
            Exec("RELEASE bulk")
            w.Err(4819, 16, ex.Message)
            w.Done(2, 0, 0)
        End Try
    End Sub

    '==== system tables: refreshed as temp tables when a statement names them

    Public Sub RefreshSystemTable(name As String)
        Select Case name.ToLowerInvariant()
            Case "sysdatabases"
                Exec("CREATE TEMP TABLE IF NOT EXISTS sysdatabases(name TEXT, dbid INTEGER)")
                Exec("DELETE FROM temp.sysdatabases")
                Dim i = 1
                For Each f In Directory.GetFiles(Program.DataDir, "*.db")
                    ' dbid follows the order in which Directory.GetFiles lists the files, so
                    ' master need not be 1 as it is in SQL Server.
                    Scalar("INSERT INTO temp.sysdatabases VALUES (@n, @i)", New Dictionary(Of String, Object) From {{"@n", Path.GetFileNameWithoutExtension(f)}, {"@i", CLng(i)}})
                    i += 1
                Next
            Case "sysobjects", "syscomments"
                Exec("CREATE TEMP TABLE IF NOT EXISTS sysobjects(id INTEGER, name TEXT, xtype TEXT, type TEXT, parent_obj INTEGER)")
                Exec("CREATE TEMP TABLE IF NOT EXISTS syscomments(id INTEGER, colid INTEGER, text TEXT)")
                Exec("DELETE FROM temp.sysobjects")
                Exec("DELETE FROM temp.syscomments")
                Dim objs As New List(Of String())
                Using cmd = mConn.CreateCommand()
                    ' Only tables, views, procedures and named DEFAULT constraints are listed,
                    ' while SQL Server's sysobjects also holds keys, checks, triggers, functions
                    ' and system objects.
                    cmd.CommandText = "SELECT type, name, sql FROM sqlite_master WHERE name NOT LIKE 'sqlite%' AND name <> '__procedures' AND type IN ('table','view') UNION ALL SELECT 'procedure', name, body FROM __procedures"
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            objs.Add({r.GetString(0), r.GetString(1), If(r.IsDBNull(2), "", r.GetString(2))})
                        End While
                    End Using
                End Using
                For Each o In objs
                    Dim t = If(o(0) = "table", "U", If(o(0) = "view", "V", "P"))
                    AddObject(o(1), t, 0, If(t = "P", o(2), ""))
                    If t = "U" Then
                        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(o(2), "CONSTRAINT\s+[\[""]?(\w+)[\]""]?\s+DEFAULT\s*(\((?:[^()]|\([^()]*\))*\)|'[^']*'|[^\s,)]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                            AddObject(m.Groups(1).Value, "D", ObjectId(o(1)), m.Groups(2).Value)
                        Next
                    End If
                Next
        End Select
    End Sub

    Private Sub AddObject(name As String, type As String, parent As Long, text As String)
        Dim ps As New Dictionary(Of String, Object) From {{"@i", ObjectId(name)}, {"@n", name}, {"@t", type}, {"@p", parent}, {"@x", text}}
        Scalar("INSERT INTO temp.sysobjects VALUES (@i, @n, @t, @t, @p)", ps)
        If text <> "" Then Scalar("INSERT INTO temp.syscomments VALUES (@i, 1, @x)", ps)
    End Sub

    ''' <summary>A stable id for an object name (what object_id() and sysobjects.id give).</summary>
    Public Shared Function ObjectId(name As String) As Long
        ' Ids come from a hash of the lowercased name; for "a", 17*31+97 = 624, plus 1000 gives
        ' 1624. The same name therefore gets the same id in every database, and two names can
        ' share one, unlike SQL Server's ids, which are assigned when an object is created and are
        ' unique within a database.
        Dim h As Long = 17
        For Each ch In name.ToLowerInvariant()
            h = (h * 31 + AscW(ch)) And &H3FFFFFFF
        Next
        Return h + 1000
    End Function

    Public Function ObjectExists(name As String) As Boolean
        Using cmd = mConn.CreateCommand()
            cmd.CommandText = "SELECT count(*) FROM (SELECT name FROM sqlite_master UNION ALL SELECT name FROM sqlite_temp_master UNION ALL SELECT name FROM __procedures) WHERE name = @n COLLATE NOCASE"
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            If CLng(cmd.ExecuteScalar()) > 0 Then Return True
        End Using
        RefreshSystemTable("sysobjects")
        Return CLng(Scalar("SELECT count(*) FROM temp.sysobjects WHERE name = @n COLLATE NOCASE", New Dictionary(Of String, Object) From {{"@n", name}})) > 0
    End Function

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return mInTran
        End Get
    End Property
End Class

''' <summary>An error with a SQL Server error number.</summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>An error already written to the reply.</summary>
Public Class HandledError
    Inherits Exception
End Class
