' Stand-in for Microsoft SQL Server: splits T-SQL batches into statements and translates the T-SQL forms that the
' programs send into SQLite's: [names], N'..', 0x.. literals, TOP n, CAST/CONVERT to binary(n)/nchar(n) with SQL
' Server's bytes (UTF-16LE), dbo./master.. prefixes, SELECT .. INTO #temp, IDENTITY, object_id(), @@ variables.

''' <summary>A token: w word, q quoted name, s string, n number, x hex (0x..), p @variable, o symbol.</summary>
Public Class Tok
    Public Kind As Char
    Public Text As String

    Public ReadOnly Property Upper As String
        Get
            Return If(Kind = "w"c, Text.ToUpperInvariant(), "")
        End Get
    End Property
End Class

Public Module SqlTranslate
    Public ReadOnly Starters As New HashSet(Of String) From {"SELECT", "INSERT", "UPDATE", "DELETE", "SET", "EXEC", "EXECUTE", "CREATE", "ALTER",
        "DROP", "USE", "IF", "BEGIN", "COMMIT", "ROLLBACK"}

    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim nx = If(i + 1 < sql.Length, sql(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nx = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, sql.Length, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder
                i += 1
                While i < sql.Length
                    If sql(i) = "'"c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue While
                        Exit While
                    End If
                    sb.Append(sql(i)) : i += 1
                End While
                i += 1
                toks.Add(New Tok With {.Kind = "s"c, .Text = sb.ToString()})
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                Dim e = sql.IndexOf(close, i + 1)
                If e < 0 Then e = sql.Length
                toks.Add(New Tok With {.Kind = "q"c, .Text = sql.Substring(i + 1, e - i - 1)})
                i = e + 1
            ElseIf c = "0"c AndAlso (nx = "x"c OrElse nx = "X"c) Then
                Dim j = i + 2
                While j < sql.Length AndAlso Uri.IsHexDigit(sql(j)) : j += 1 : End While
                Dim hex = sql.Substring(i + 2, j - i - 2)
                If hex.Length Mod 2 = 1 Then hex = "0" & hex
                toks.Add(New Tok With {.Kind = "x"c, .Text = hex})
                i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                Dim j = i
                While j < sql.Length AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c OrElse ((sql(j) = "e"c OrElse sql(j) = "E"c) AndAlso j + 1 < sql.Length AndAlso (Char.IsDigit(sql(j + 1)) OrElse sql(j + 1) = "-"c)) OrElse ((sql(j) = "-"c) AndAlso (sql(j - 1) = "e"c OrElse sql(j - 1) = "E"c)))
                    j += 1
                End While
                toks.Add(New Tok With {.Kind = "n"c, .Text = sql.Substring(i, j - i)})
                i = j
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim j = i + 1
                If c = "@"c AndAlso nx = "@"c Then j += 1
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "#"c OrElse sql(j) = "$"c)
                    j += 1
                End While
                Dim t = sql.Substring(i, j - i)
                toks.Add(New Tok With {.Kind = If(c = "@"c, "p"c, If(c = "#"c, "q"c, "w"c)), .Text = t})
                i = j
            Else
                Dim two = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "||" Then
                    toks.Add(New Tok With {.Kind = "o"c, .Text = two}) : i += 2
                Else
                    toks.Add(New Tok With {.Kind = "o"c, .Text = c.ToString()}) : i += 1
                End If
            End If
        End While
        Return toks
    End Function

    Private Function DepthChange(toks As List(Of Tok), i As Integer) As Integer
        Dim t = toks(i)
        If t.Text = "(" AndAlso t.Kind = "o"c Then Return 1
        If t.Text = ")" AndAlso t.Kind = "o"c Then Return -1
        If t.Upper = "CASE" Then Return 1
        If t.Upper = "END" Then Return -1
        If t.Upper = "BEGIN" Then
            Dim n = If(i + 1 < toks.Count, toks(i + 1).Upper, "")
            If n <> "TRAN" AndAlso n <> "TRANSACTION" Then Return 1
        End If
        Return 0
    End Function

    ''' <summary>Splits a batch into statements: at ";" and where a statement keyword starts a new statement.</summary>
    Public Function Split(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim stmts As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0
        For i = 0 To toks.Count - 1
            Dim t = toks(i)
            ' CREATE PROCEDURE takes the rest of the batch as its body.
            Dim isProc = cur.Count > 1 AndAlso cur(0).Upper = "CREATE" AndAlso (cur(1).Upper = "PROCEDURE" OrElse cur(1).Upper = "PROC")
            If depth = 0 AndAlso t.Kind = "o"c AndAlso t.Text = ";" AndAlso Not isProc Then
                If cur.Count > 0 Then stmts.Add(cur)
                cur = New List(Of Tok)
                Continue For
            End If
            If depth = 0 AndAlso cur.Count > 0 AndAlso Starters.Contains(t.Upper) AndAlso Not Continues(cur, t) Then
                stmts.Add(cur)
                cur = New List(Of Tok)
            End If
            depth = Math.Max(0, depth + DepthChange(toks, i))
            cur.Add(t)
        Next
        If cur.Count > 0 Then stmts.Add(cur)
        Return stmts
    End Function

    Private Function Continues(cur As List(Of Tok), t As Tok) As Boolean
        Dim k = t.Upper
        Dim first = cur(0).Upper
        Dim prev = cur(cur.Count - 1)
        If (prev.Kind = "o"c AndAlso prev.Text <> ")") OrElse {"UNION", "ALL", "EXCEPT", "INTERSECT", "TABLE", "VIEW", "PROCEDURE", "PROC", "INTO", "FROM", "JOIN", "ELSE", "THEN", "AS", "EXISTS", "NOT"}.Contains(prev.Upper) Then Return True
        Select Case first
            Case "IF"
                Dim b = IfBodyStart(cur)
                If b >= cur.Count Then Return True
                Dim e = FindTop(cur, "ELSE", b)
                If e >= 0 Then
                    If e = cur.Count - 1 Then Return True
                    Return Continues(cur.GetRange(e + 1, cur.Count - e - 1), t)
                End If
                Return Continues(cur.GetRange(b, cur.Count - b), t)
            Case "CREATE"
                Dim k2 = If(cur.Count > 1, cur(1).Upper, "")
                Return k2 = "PROCEDURE" OrElse k2 = "PROC" OrElse k2 = "VIEW" OrElse k2 = "TRIGGER" OrElse k2 = "FUNCTION"
            Case "INSERT" : Return (k = "SELECT" OrElse k = "EXEC") AndAlso FindTop(cur, "SELECT", 1) < 0
            Case "UPDATE" : Return k = "SET" AndAlso FindTop(cur, "SET", 1) < 0
            Case "ALTER" : Return (k = "DROP" OrElse k = "ALTER") AndAlso FindTop(cur, "DROP", 1) < 0 AndAlso FindTop(cur, "ADD", 1) < 0 AndAlso FindTop(cur, "ALTER", 1) < 0
        End Select
        Return False
    End Function

    ''' <summary>Where an IF statement's body starts: the first statement keyword at depth 0 after the condition.</summary>
    Public Function IfBodyStart(s As List(Of Tok)) As Integer
        Dim depth = 0
        For i = 1 To s.Count - 1
            If depth = 0 AndAlso Starters.Contains(s(i).Upper) Then Return i
            depth += DepthChange(s, i)
        Next
        Return s.Count
    End Function

    Public Function FindTop(s As List(Of Tok), word As String, from As Integer) As Integer
        Dim depth = 0
        For i = 0 To s.Count - 1
            If i >= from AndAlso depth = 0 AndAlso s(i).Upper = word Then Return i
            depth += DepthChange(s, i)
        Next
        Return -1
    End Function

    Public Function SplitTop(s As List(Of Tok), sep As String) As List(Of List(Of Tok))
        Dim parts As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim depth = 0
        For i = 0 To s.Count - 1
            If depth = 0 AndAlso s(i).Kind = "o"c AndAlso s(i).Text = sep Then parts.Add(New List(Of Tok)) : Continue For
            depth += DepthChange(s, i)
            parts(parts.Count - 1).Add(s(i))
        Next
        Return parts
    End Function

    Private Function Matching(s As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For i = open To s.Count - 1
            If s(i).Kind = "o"c AndAlso s(i).Text = "(" Then depth += 1
            If s(i).Kind = "o"c AndAlso s(i).Text = ")" Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Return s.Count - 1
    End Function

    ''' <summary>T-SQL text again (kept as a procedure's body).</summary>
    Public Function Source(s As List(Of Tok)) As String
        ' The body is rebuilt from tokens, so comments and the original spacing are lost and every
        ' string comes back as N'..', whereas SQL Server keeps a procedure's text as it was sent.
        Return String.Join(" ", s.Select(Function(t) If(t.Kind = "q"c AndAlso Not t.Text.StartsWith("#"), "[" & t.Text & "]",
            If(t.Kind = "s"c, "N'" & t.Text.Replace("'", "''") & "'", If(t.Kind = "x"c, "0x" & t.Text, t.Text)))))
    End Function

    Private Function Quote(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    ''' <summary>One statement in SQLite's form.</summary>
    Public Function Translate(s As List(Of Tok), e As SqlEngine) As String
        Dim k = s(0).Upper
        Select Case k
            Case "SELECT"
                Dim into = FindTop(s, "INTO", 0)
                If into > 0 Then
                    Dim target = s(into + 1).Text
                    Dim rest = s.GetRange(0, into)
                    rest.AddRange(s.GetRange(into + 2, s.Count - into - 2))
                    Return "CREATE " & If(target.StartsWith("#"), "TEMP ", "") & "TABLE " & Quote(target) & " AS " & Emit(rest, e)
                End If
            Case "UPDATE"
                ' SET T.col = ...: SQLite names the column alone.
                Dim setAt = FindTop(s, "SET", 1)
                Dim t = New List(Of Tok)(s)
                For i = t.Count - 4 To setAt + 1 Step -1
                    If (t(i - 1).Upper = "SET" OrElse t(i - 1).Text = ",") AndAlso t(i + 1).Text = "." AndAlso t(i + 3).Text = "=" Then
                        If TopLevel(t, i) Then t.RemoveRange(i, 2)
                    End If
                Next
                Return Emit(t, e)
        End Select
        Return Emit(s, e)
    End Function

    Private Function TopLevel(s As List(Of Tok), at As Integer) As Boolean
        Dim depth = 0
        For i = 0 To at - 1
            depth += DepthChange(s, i)
        Next
        Return depth = 0
    End Function

    ''' <summary>ALTER TABLE t ADD col ..., DROP COLUMN a, b, DROP CONSTRAINT n. Returns False for other forms.</summary>
    Public Function AlterTable(s As List(Of Tok), e As SqlEngine) As Boolean
        If s.Count < 4 OrElse s(1).Upper <> "TABLE" Then Return False
        Dim table = Emit(s.GetRange(2, 1), e)
        Dim op = s(3).Upper
        Dim rest = s.GetRange(4, s.Count - 4)
        If op = "ADD" Then
            For Each part In SplitTop(rest, ",")
                ' A CONSTRAINT or PRIMARY KEY clause in ADD is skipped without error, while SQL
                ' Server adds it to the table.
                If part.Count = 0 OrElse part(0).Upper = "CONSTRAINT" OrElse part(0).Upper = "PRIMARY" Then Continue For
                If part(0).Upper = "COLUMN" Then part.RemoveAt(0)
                ' A DEFAULT without a name gets SQL Server's generated one: DF__table__colum__hex.
                Dim d = part.FindIndex(Function(t) t.Upper = "DEFAULT")
                If d > 0 AndAlso part(d - 2).Upper <> "CONSTRAINT" Then
                    Dim tn = s(2).Text, cn = part(0).Text
                    Dim cname = "DF__" & tn.Substring(0, Math.Min(9, tn.Length)) & "__" & cn.Substring(0, Math.Min(5, cn.Length)) & "__" & (SqlEngine.ObjectId(tn & "." & cn) And &H7FFFFFFF).ToString("X8")
                    part.InsertRange(d, {New Tok With {.Kind = "w"c, .Text = "CONSTRAINT"}, New Tok With {.Kind = "q"c, .Text = cname}})
                End If
                e.Exec("ALTER TABLE " & table & " ADD COLUMN " & Emit(part, e))
            Next
            Return True
        ElseIf op = "DROP" Then
            ' DROP [CONSTRAINT] name: SQLite keeps a column's default with the column.
            If rest.Count = 0 OrElse rest(0).Upper <> "COLUMN" Then Return True
            rest.RemoveAt(0)
            For Each part In SplitTop(rest, ",")
                If part.Count > 0 Then e.Exec("ALTER TABLE " & table & " DROP COLUMN " & Emit(part, e))
            Next
            Return True
        End If
        Return False
    End Function

    ''' <summary>Tokens in SQLite's form.</summary>
    Public Function Emit(s As List(Of Tok), e As SqlEngine) As String
        Dim out As New List(Of String)
        Dim depth = 0
        Dim limits As New Dictionary(Of Integer, String)
        Dim dropPk = False
        Dim i = 0
        While i < s.Count
            Dim t = s(i)
            Dim u = t.Upper
            Dim nxt = If(i + 1 < s.Count, s(i + 1), New Tok With {.Kind = " "c, .Text = ""})
            If (t.Kind = "w"c OrElse t.Kind = "q"c) AndAlso nxt.Text = "." AndAlso (t.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) OrElse t.Text.Equals("master", StringComparison.OrdinalIgnoreCase)) Then
                i += 2
                If i < s.Count AndAlso s(i).Text = "." Then i += 1
                Continue While
            End If
            If t.Kind = "o"c AndAlso t.Text = "." AndAlso nxt.Text = "." Then i += 2 : Continue While
            Select Case t.Kind
                Case "s"c : out.Add("'" & t.Text.Replace("'", "''") & "'")
                Case "q"c : out.Add(Quote(t.Text))
                Case "x"c : out.Add("X'" & t.Text & "'")
                Case "p"c
                    Select Case t.Text.ToUpperInvariant()
                        ' Only 0 or 1 comes out here; SQL Server's @@TRANCOUNT counts each nested
                        ' BEGIN TRANSACTION.
                        Case "@@TRANCOUNT" : out.Add(If(e IsNot Nothing AndAlso e.InTransaction, "1", "0"))
                        Case "@@IDENTITY" : out.Add("last_insert_rowid()")
                        ' SQL Server's @@ROWCOUNT also counts the rows a SELECT returns; SQLite's
                        ' changes() counts only rows changed by INSERT, UPDATE or DELETE.
                        Case "@@ROWCOUNT" : out.Add("changes()")
                        Case Else : out.Add(t.Text)
                    End Select
                Case "o"c
                    If t.Text = "(" Then depth += 1
                    If t.Text = ")" Then
                        If limits.ContainsKey(depth) Then out.Add("LIMIT " & limits(depth)) : limits.Remove(depth)
                        depth -= 1
                    End If
                    ' "+" becomes string concatenation only next to a string literal, so two
                    ' string columns added together stay a numeric addition in SQLite, where SQL
                    ' Server would join them.
                    If t.Text = "+" AndAlso (nxt.Kind = "s"c OrElse (i > 0 AndAlso s(i - 1).Kind = "s"c)) Then out.Add("||") Else out.Add(t.Text)
                Case "w"c
                    ' Only the count is read: with TOP 10 PERCENT this gives LIMIT 10 and leaves
                    ' PERCENT in the text, and WITH TIES is not handled, where SQL Server returns
                    ' a share of the rows or the tied rows.
                    If u = "TOP" Then
                        Dim n As String
                        If nxt.Text = "(" Then
                            Dim m = Matching(s, i + 1)
                            n = Emit(s.GetRange(i + 2, m - i - 2), e)
                            i = m + 1
                        Else
                            n = nxt.Text
                            i += 2
                        End If
                        limits(depth) = n
                        Continue While
                    ElseIf (u = "CAST" OrElse u = "CONVERT") AndAlso nxt.Text = "(" Then
                        Dim m = Matching(s, i + 1)
                        Dim inner = s.GetRange(i + 2, m - i - 2)
                        Dim expr As List(Of Tok), type As List(Of Tok)
                        If u = "CONVERT" Then
                            ' A third CONVERT argument, the style, is ignored here, while SQL
                            ' Server uses it to format dates, numbers and binary values.
                            Dim parts = SplitTop(inner, ",")
                            type = parts(0) : expr = parts(1)
                        Else
                            Dim asAt = FindTop(inner, "AS", 0)
                            expr = inner.GetRange(0, asAt) : type = inner.GetRange(asAt + 1, inner.Count - asAt - 1)
                        End If
                        out.Add(CastTo(Emit(expr, e), type))
                        i = m + 1
                        Continue While
                    ElseIf u = "ISNULL" AndAlso nxt.Text = "(" Then
                        ' SQL Server's ISNULL converts the replacement to the first argument's
                        ' type and may cut it short; SQLite's IFNULL returns the replacement
                        ' unchanged.
                        out.Add("IFNULL")
                    ElseIf u = "SCOPE_IDENTITY" AndAlso nxt.Text = "(" Then
                        out.Add("last_insert_rowid()")
                        i += 3
                        Continue While
                    ElseIf u = "OBJECT_ID" AndAlso nxt.Text = "(" AndAlso i + 2 < s.Count AndAlso s(i + 2).Kind = "s"c Then
                        Dim name = s(i + 2).Text.Replace("[", "").Replace("]", "")
                        name = name.Substring(name.LastIndexOf("."c) + 1)
                        out.Add(If(e IsNot Nothing AndAlso e.ObjectExists(name), SqlEngine.ObjectId(name).ToString(), "NULL"))
                        i = Matching(s, i + 1) + 1
                        Continue While
                    ElseIf u = "IDENTITY" AndAlso nxt.Text = "(" Then
                        ' int IDENTITY(1,1) [PRIMARY KEY]: the key SQLite assigns.
                        ' SQLite's key must be named INTEGER: "integer" in lower case marks a bigint one (see SetType).
                        If out.Count > 0 Then out(out.Count - 1) = If(out(out.Count - 1).ToLowerInvariant().Contains("bigint"), "integer", "INTEGER")
                        ' The seed and increment in IDENTITY(seed, increment) are skipped with the
                        ' parentheses, so numbering always starts at 1 and steps by 1, unlike SQL
                        ' Server, which uses the given values.
                        out.Add("PRIMARY KEY AUTOINCREMENT")
                        dropPk = True
                        i = Matching(s, i + 1) + 1
                        Continue While
                    ElseIf dropPk AndAlso u = "PRIMARY" AndAlso nxt.Upper = "KEY" Then
                        i += 2
                        If i < s.Count AndAlso (s(i).Upper = "CLUSTERED" OrElse s(i).Upper = "NONCLUSTERED") Then i += 1
                        Continue While
                    ElseIf u = "CLUSTERED" OrElse u = "NONCLUSTERED" Then
                        i += 1
                        Continue While
                    ElseIf (u = "SYSDATABASES" OrElse u = "SYSOBJECTS" OrElse u = "SYSCOMMENTS") AndAlso e IsNot Nothing Then
                        e.RefreshSystemTable(u)
                        out.Add("temp." & u.ToLowerInvariant())
                    ElseIf t.Text.StartsWith("#") Then
                        out.Add(Quote(t.Text))
                    ElseIf (u = "MAX") AndAlso i > 0 AndAlso s(i - 1).Text = "(" AndAlso out.Count >= 2 Then
                        ' nvarchar(max): SQLite's type name takes no "max".
                        out.RemoveAt(out.Count - 1)
                        depth -= 1
                        i += 2
                        Continue While
                    Else
                        out.Add(t.Text)
                    End If
                Case Else : out.Add(t.Text)
            End Select
            If dropPk AndAlso t.Text = "," AndAlso depth <= 1 Then dropPk = False
            i += 1
        End While
        If limits.ContainsKey(0) Then out.Add("LIMIT " & limits(0))
        Return String.Join(" ", out)
    End Function

    ''' <summary>CAST/CONVERT: binary(n) and nchar(n) as SQL Server makes them (tsql_binary, tsql_nchar), numbers as SQLite's.</summary>
    Private Function CastTo(expr As String, type As List(Of Tok)) As String
        Dim name = type(0).Text.ToLowerInvariant()
        ' A missing length gives -1, which becomes 1 for binary, char and nchar and no limit for
        ' varbinary; SQL Server's CAST and CONVERT take a missing length as 30 for each of these,
        ' so only nvarchar and varchar match it.
        Dim n = If(type.Count >= 4 AndAlso type(1).Text = "(", If(type(2).Upper = "MAX", "-1", type(2).Text), "-1")
        Select Case name
            Case "binary" : Return "tsql_binary(" & expr & ", " & If(n = "-1", "1", n) & ", 1)"
            Case "varbinary", "image" : Return "tsql_binary(" & expr & ", " & n & ", 0)"
            Case "nchar", "char" : Return "tsql_nchar(" & expr & ", " & If(n = "-1", "1", n) & ", 1)"
            Case "nvarchar", "varchar", "ntext", "text" : Return "tsql_nchar(" & expr & ", " & If(n = "-1", "30", n) & ", 0)"
            Case "int", "bigint", "smallint", "tinyint", "bit" : Return "CAST(" & expr & " AS INTEGER)"
            Case "float", "real", "decimal", "numeric", "money" : Return "CAST(" & expr & " AS REAL)"
            Case Else : Return "(" & expr & ")"
        End Select
    End Function
End Module

'==== functions registered with SQLite

''' <summary>CAST(x AS binary(n)) / varbinary(n): strings as UTF-16LE, ints as 4 big-endian bytes; binary pads with zeros.</summary>
<SqliteFunction(Name:="tsql_binary", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class FnBinary
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
        Dim b = SqlEngine.AsBytes(args(0))
        Dim n = CInt(args(1))
        If n < 0 Then Return b
        If b.Length > n OrElse CLng(args(2)) = 1 Then Array.Resize(b, n)
        Return b
    End Function
End Class

''' <summary>CAST(x AS nchar(n)) / nvarchar(n): bytes read as UTF-16LE; nchar pads with spaces.</summary>
<SqliteFunction(Name:="tsql_nchar", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class FnNChar
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
        Dim s = SqlEngine.AsText(args(0))
        Dim n = CInt(args(1))
        If s.Length > n Then s = s.Substring(0, n)
        If CLng(args(2)) = 1 Then s = s.PadRight(n)
        Return s
    End Function
End Class

<SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class FnGetDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return SqlEngine.ToSqlite(DateTime.Now)
    End Function
End Class
