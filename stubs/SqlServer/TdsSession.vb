' Stand-in for Microsoft SQL Server: one client connection, the TDS 7.4 protocol (PRELOGIN without encryption, LOGIN7,
' SQL batches, RPC, transaction manager requests, bulk load); the statements themselves run in SqlEngine.
Imports System.Net.Sockets

Public Class TdsSession
    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mEngine As New SqlEngine
    Private mTranId As Long
    Private mLoginDb As String

    Public Sub New(client As TcpClient)
        mClient = client
        mStream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Dim w As New TdsWriter
                Select Case type
                    Case 18 : PreLogin(w)
                    Case 16 : If Not Login(msg, w) Then Send(w) : Exit Do
                    Case 1 : Batch(msg, w)
                    Case 3 : Rpc(msg, w)
                    Case 14 : TranRequest(msg, w)
                    Case 7 : mEngine.BulkLoad(New TdsReader(msg, 0), w)
                    Case 6 : w.Done(&H20, 0, 0)
                    Case Else : Exit Do
                End Select
                Send(w)
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        Finally
            mEngine.Close()
            mClient.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim hdr(7) As Byte
        Do
            If Not ReadFull(hdr, 8) Then Return Nothing
            type = hdr(0)
            ' A pooled connection taken again comes with "reset connection": temp tables, transaction and database go back.
            If ms.Length = 0 AndAlso (hdr(1) And 8) <> 0 Then mEngine.Reset(mLoginDb)
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            Dim body(len - 9) As Byte
            If Not ReadFull(body, len - 8) Then Return Nothing
            ms.Write(body, 0, len - 8)
            If (hdr(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadFull(buf As Byte(), count As Integer) As Boolean
        Dim off = 0
        While off < count
            Dim n = mStream.Read(buf, off, count - off)
            If n <= 0 Then Return False
            off += n
        End While
        Return True
    End Function

    Private Sub Send(w As TdsWriter)
        Dim data = w.ToArray()
        Const Size = 4088
        Dim off = 0, id = 1
        Do
            Dim n = Math.Min(Size, data.Length - off)
            Dim pkt(n + 7) As Byte
            pkt(0) = 4
            pkt(1) = If(off + n >= data.Length, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And 255)
            ' Bytes 4 and 5 (SPID) and byte 7 (window) stay zero. SQL Server puts the session's
            ' SPID in every packet it sends.
            pkt(6) = CByte(id And 255)
            Buffer.BlockCopy(data, off, pkt, 8, n)
            mStream.Write(pkt, 0, pkt.Length)
            off += n : id += 1
        Loop While off < data.Length
    End Sub

    ''' <summary>
    ''' The client's PRELOGIN message is never passed in, so every client gets the same fixed reply.
    ''' A real SQL Server reads the client's options and can negotiate TLS.
    ''' </summary>
    Private Sub PreLogin(w As TdsWriter)
        ' Options: VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS, terminator.
        Dim data As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                              12, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        w.Bytes(data)
    End Sub

    Private Function Login(msg As Byte(), w As TdsWriter) As Boolean
        Dim packetSize = BitConverter.ToInt32(msg, 8)
        Dim user = LoginString(msg, 40)
        Dim pwBytes = LoginBytes(msg, 44)
        For i = 0 To pwBytes.Length - 1
            Dim b = pwBytes(i) Xor &HA5
            pwBytes(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim password = Encoding.Unicode.GetString(pwBytes)
        Dim db = LoginString(msg, 68)
        If user <> Program.LoginUser OrElse password <> Program.LoginPassword Then
            w.Err(18456, 14, "Login failed for user '" & user & "'.")
            w.Done(2, 0, 0)
            Return False
        End If
        mLoginDb = If(db = "", "master", db)
        Dim err = mEngine.Use(mLoginDb)
        If err IsNot Nothing Then
            w.Err(4060, 11, err)
            w.Err(18456, 14, "Login failed for user '" & user & "'.")
            w.Done(2, 0, 0)
            Return False
        End If
        w.EnvDatabase(mEngine.Database, "master")
        ' Collation (SQL_Latin1_General_CP1_CI_AS), packet size.
        w.Byte(&HE3) : w.UShort(8) : w.Byte(7) : w.Byte(5) : w.Bytes(TdsWriter.Collation) : w.Byte(0)
        ' The client's requested packet size is echoed back as accepted, yet Send still splits
        ' replies into packets of at most 4096 bytes. A real server switches to the negotiated
        ' size after login.
        w.EnvChange(4, packetSize.ToString(), "4096")
        ' LOGINACK: interface 1, TDS 7.4, program name, version 11.0.
        Dim prog = "Microsoft SQL Server"
        w.Byte(&HAD) : w.UShort(CUShort(1 + 4 + 1 + prog.Length * 2 + 4))
        w.Byte(1) : w.Bytes({&H74, 0, 0, 4}) : w.BVarChar(prog) : w.Bytes({11, 0, 0, 0})
        w.Done(0, 0, 0)
        Return True
    End Function

    Private Shared Function LoginBytes(msg As Byte(), pos As Integer) As Byte()
        Dim off = BitConverter.ToUInt16(msg, pos), cch = BitConverter.ToUInt16(msg, pos + 2)
        Dim b(cch * 2 - 1) As Byte
        Buffer.BlockCopy(msg, off, b, 0, cch * 2)
        Return b
    End Function

    Private Shared Function LoginString(msg As Byte(), pos As Integer) As String
        Return Encoding.Unicode.GetString(LoginBytes(msg, pos))
    End Function

    Private Shared Function SkipHeaders(msg As Byte()) As Integer
        ' ALL_HEADERS: its total length comes first.
        Return BitConverter.ToInt32(msg, 0)
    End Function

    Private Sub Batch(msg As Byte(), w As TdsWriter)
        Dim off = SkipHeaders(msg)
        Dim sql = Encoding.Unicode.GetString(msg, off, msg.Length - off)
        mEngine.RunBatch(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), w, False)
    End Sub

    Private Sub Rpc(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg, SkipHeaders(msg))
        While r.Pos < msg.Length
            Dim nameLen = r.UShort()
            Dim name As String
            If nameLen = &HFFFF Then
                Dim id = r.UShort()
                name = If(id = 10, "sp_executesql", If(id = 11, "sp_prepare", If(id = 13, "sp_prepexec", "proc" & id)))
            Else
                name = r.Str(nameLen)
            End If
            r.UShort() ' option flags
            Dim names As New List(Of String), values As New List(Of Object)
            While r.Pos < msg.Length AndAlso msg(r.Pos) <> &HFF AndAlso msg(r.Pos) <> &H80
                names.Add(r.Str(r.Byte()))
                ' Status flags, including the by-reference bit, are dropped and no RETURNVALUE
                ' tokens are written, so output parameters never come back. SQL Server returns
                ' them.
                r.Byte() ' status flags
                values.Add(r.TypedValue())
            End While
            If r.Pos < msg.Length Then r.Byte()
            Dim ps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                ' values(1), the parameter declaration, is skipped and never checked against the
                ' passed parameters. SQL Server rejects parameters that do not match it.
                For i = 2 To names.Count - 1
                    ps(names(i)) = values(i)
                Next
                mEngine.RunBatch(CStr(values(0)), ps, w, True)
            Else
                For i = 0 To names.Count - 1
                    ps(If(names(i) = "", "@" & i, names(i))) = values(i)
                Next
                mEngine.RunProcedure(name, ps, w)
            End If
            ' The return status is always 0 here. SQL Server sends the value the procedure
            ' actually returned.
            w.Byte(&H79) : w.Int(0)
            w.Done(0, 0, 0, &HFE)
        End While
    End Sub

    Private Sub TranRequest(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg, SkipHeaders(msg))
        ' Only begin, commit and rollback act. Any other request type, such as a save point, gets
        ' a bare DONE with no error. The isolation level and name of a begin request are not read,
        ' nor is the flag asking a commit or rollback to start a new transaction.
        Select Case r.UShort()
            Case 5 ' begin
                mEngine.Exec("BEGIN")
                mTranId += 1
                w.Byte(&HE3) : w.UShort(11) : w.Byte(8) : w.Byte(8) : w.Bytes(BitConverter.GetBytes(mTranId)) : w.Byte(0)
            Case 7, 8 ' commit, rollback
                Dim commit = (msg(r.Pos - 2) = 7)
                mEngine.Exec(If(commit, "COMMIT", "ROLLBACK"))
                w.Byte(&HE3) : w.UShort(11) : w.Byte(If(commit, 9, 10)) : w.Byte(0) : w.Byte(8)
                w.Bytes(BitConverter.GetBytes(mTranId))
        End Select
        w.Done(0, 0, 0)
    End Sub
End Class

''' <summary>Reads the values of a TDS message.</summary>
Public Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte(), pos As Integer)
        Me.Data = data
        Me.Pos = pos
    End Sub

    Public Function [Byte]() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function [UShort]() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function Int() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function

    Public Function Take(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    Public Function Str(chars As Integer) As String
        Return Encoding.Unicode.GetString(Take(chars * 2))
    End Function

    ''' <summary>Reads a TYPE_INFO.</summary>
    Public Function TypeInfo() As TdsType
        Dim t As New TdsType With {.Code = [Byte]()}
        Select Case t.Code
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24, &H6A, &H6C
                t.Length = [Byte]()
                If t.Code = &H6A OrElse t.Code = &H6C Then t.Precision = [Byte]() : t.Scale = [Byte]()
            Case &H2A, &H29, &H2B : t.Scale = [Byte]()
            ' The five collation bytes are skipped, and Value decodes these types with
            ' Encoding.Default rather than the code page the collation names, as SQL Server does.
            Case &HE7, &HA7, &HEF, &HAF : t.Length = [UShort]() : Take(5)
            Case &HA5, &HAD : t.Length = [UShort]()
            Case &H63, &H23, &H22
                t.Length = Int()
                If t.Code <> &H22 Then Take(5)
            Case &HF1 : If [Byte]() <> 0 Then Str([Byte]()) : Str([Byte]()) : Str([UShort]())
            Case &H30 : t.Length = 1
            Case &H34 : t.Length = 2
            Case &H38 : t.Length = 4
            Case &H7F : t.Length = 8
            Case &H32 : t.Length = 1
            Case &H3E : t.Length = 8
            Case &H3D : t.Length = 8
        End Select
        Return t
    End Function

    Public Function TypedValue() As Object
        Return Value(TypeInfo())
    End Function

    ''' <summary>Reads one value of the given type (a parameter or a bulk-load row field).</summary>
    Public Function Value(t As TdsType) As Object
        Dim b As Byte()
        Select Case t.Code
            Case &H30, &H34, &H38, &H7F, &H32, &H3E, &H3D ' fixed length
                b = Take(t.Length)
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                If t.Length = &HFFFF Then
                    b = Plp()
                Else
                    Dim n = [UShort]()
                    b = If(n = &HFFFF, Nothing, Take(n))
                End If
            Case &H63, &H23, &H22
                Dim n = Int()
                b = If(n < 0, Nothing, Take(n))
            Case &HF1
                b = Plp()
            Case &H28
                Dim n = [Byte]()
                b = If(n = 0, Nothing, Take(n))
            Case Else
                Dim n = [Byte]()
                b = If(n = 0, Nothing, Take(n))
        End Select
        If b Is Nothing Then Return DBNull.Value
        Select Case t.Code
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case b.Length
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68, &H32 : Return CLng(b(0))
            Case &H6D, &H3E, &H3B
                Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6E, &H3C, &H7A
                Dim v As Long = If(b.Length = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4))
                ' Money, like decimal below, becomes a Double, so large or very precise values
                ' lose digits that SQL Server keeps exact.
                Return v / 10000.0
            Case &H6A, &H6C
                Dim lo(15) As Byte
                Buffer.BlockCopy(b, 1, lo, 0, b.Length - 1)
                Dim d As New Decimal(BitConverter.ToInt32(lo, 0), BitConverter.ToInt32(lo, 4), BitConverter.ToInt32(lo, 8), b(0) = 0, CByte(t.Scale))
                Return CDbl(d)
            Case &H6F, &H3D, &H3A
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
            Case &H28
                Return New DateTime(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
            Case &H2A, &H2B
                Dim tlen = b.Length - 3 - If(t.Code = &H2B, 2, 0)
                Dim ticks As Long = 0
                For i = tlen - 1 To 0 Step -1
                    ticks = (ticks << 8) Or b(i)
                Next
                ticks *= CLng(Math.Pow(10, 7 - t.Scale))
                Dim days = b(tlen) Or (CInt(b(tlen + 1)) << 8) Or (CInt(b(tlen + 2)) << 16)
                Return New DateTime(1, 1, 1).AddDays(days).AddTicks(ticks)
            Case &HE7, &HEF, &H63, &HF1 : Return Encoding.Unicode.GetString(b)
            Case &HA7, &HAF, &H23 : Return Encoding.Default.GetString(b)
            Case &H24 : Return New Guid(b).ToString()
            Case Else : Return b
        End Select
    End Function

    Private Function Plp() As Byte()
        Dim total = BitConverter.ToInt64(Data, Pos)
        Pos += 8
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = Int()
            If n = 0 Then Exit Do
            ms.Write(Data, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function
End Class

Public Class TdsType
    Public Code As Byte
    Public Length As Integer
    Public Precision As Byte
    Public Scale As Byte
End Class

''' <summary>Builds the tokens of a reply.</summary>
Public Class TdsWriter
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly mBuf As New MemoryStream
    Public Errors As String = ""
    Private mLastDone As Long = -1

    Public Function ToArray() As Byte()
        Return mBuf.ToArray()
    End Function

    Public Sub [Byte](b As Integer)
        mBuf.WriteByte(CByte(b And 255))
    End Sub

    Public Sub Bytes(b As Byte())
        mBuf.Write(b, 0, b.Length)
    End Sub

    Public Sub [UShort](v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Public Sub Int(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(s As String)
        [Byte](s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        [Byte](&HE3) : [UShort](3 + 2 * (newValue.Length + oldValue.Length))
        [Byte](type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    Public Sub EnvDatabase(newDb As String, oldDb As String)
        EnvChange(1, newDb, oldDb)
    End Sub

    Public Sub Err(number As Integer, cls As Integer, message As String, Optional token As Integer = &HAA)
        ' The server name is fixed and the line number written last is always 1. SQL Server
        ' reports its own instance name and the failing line of the batch.
        Dim server = "127.0.0.1"
        Errors &= message & " "
        [Byte](token)
        [UShort](4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        Int(number) : [Byte](1) : [Byte](cls)
        [UShort](message.Length) : Bytes(Encoding.Unicode.GetBytes(message))
        BVarChar(server) : BVarChar("") : Int(1)
    End Sub

    ''' <summary>DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF); status 1 more, 2 error, &H10 count.</summary>
    Public Sub Done(status As Integer, curCmd As Integer, count As Long, Optional token As Integer = &HFD)
        mLastDone = mBuf.Length
        [Byte](token) : [UShort](status) : [UShort](curCmd) : Bytes(BitConverter.GetBytes(count))
    End Sub

    Public Function EndsWithDone(token As Integer) As Boolean
        Return mLastDone >= 0 AndAlso mLastDone + 13 = mBuf.Length AndAlso mBuf.GetBuffer()(CInt(mLastDone)) = token
    End Function

    Public Sub ClearMoreBit()
        mBuf.GetBuffer()(CInt(mLastDone) + 1) = CByte(mBuf.GetBuffer()(CInt(mLastDone) + 1) And &HFE)
    End Sub

    ''' <summary>COLMETADATA and the rows of one result set.</summary>
    Public Sub Result(cols As List(Of Column), rows As List(Of Object()), browse As Boolean)
        [Byte](&H81) : [UShort](cols.Count)
        For Each c In cols
            Int(0)
            Dim flags = If(c.NotNull, 0, 1) Or 8
            If c.Identity Then flags = flags Or &H10
            If c.IsKey AndAlso browse Then flags = flags Or &H4000
            [UShort](flags)
            [Byte](c.Code)
            Select Case c.Code
                Case &H26, &H6D, &H6F, &H68 : [Byte](c.Length)
                Case &HE7 : [UShort](c.Length) : Bytes(Collation)
                Case &HA5 : [UShort](c.Length)
            End Select
            BVarChar(c.Name)
        Next
        If browse Then
            ' TABNAME and COLINFO: the base table and column of each result column, and which are keys.
            Dim tables = cols.Where(Function(c) c.BaseTable IsNot Nothing).Select(Function(c) c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            Dim tab As New TdsWriter
            For Each t In tables
                tab.Byte(1) : tab.UShort(t.Length) : tab.Bytes(Encoding.Unicode.GetBytes(t))
            Next
            Dim tb = tab.ToArray()
            [Byte](&HA4) : [UShort](tb.Length) : Bytes(tb)
            Dim ci As New TdsWriter
            For i = 0 To cols.Count - 1
                Dim c = cols(i)
                ci.Byte(i + 1)
                ci.Byte(If(c.BaseTable Is Nothing, 0, tables.FindIndex(Function(t) t.Equals(c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1))
                Dim st = If(c.IsKey, 8, 0) Or If(c.BaseColumn IsNot Nothing AndAlso c.BaseColumn <> c.Name, &H20, 0) Or If(c.BaseTable Is Nothing, 4, 0)
                ci.Byte(st)
                If (st And &H20) <> 0 Then ci.BVarChar(c.BaseColumn)
            Next
            Dim cb = ci.ToArray()
            [Byte](&HA5) : [UShort](cb.Length) : Bytes(cb)
        End If
        For Each row In rows
            [Byte](&HD1)
            For i = 0 To cols.Count - 1
                Value(cols(i), row(i))
            Next
        Next
    End Sub

    Private Sub Value(c As Column, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.Code
            Case &H26
                If isNull Then [Byte](0) : Exit Sub
                [Byte](c.Length)
                Dim l = CLng(v)
                Select Case c.Length
                    Case 1 : [Byte](CInt(l And 255))
                    Case 2 : Bytes(BitConverter.GetBytes(CShort(l)))
                    Case 4 : Int(CInt(l))
                    Case Else : Bytes(BitConverter.GetBytes(l))
                End Select
            Case &H68
                If isNull Then [Byte](0) Else [Byte](1) : [Byte](If(CBool(v), 1, 0))
            Case &H6D
                If isNull Then [Byte](0) Else [Byte](8) : Bytes(BitConverter.GetBytes(CDbl(v)))
            Case &H6F
                If isNull Then [Byte](0) : Exit Sub
                Dim d = CDate(v)
                Dim days = (d.Date - New DateTime(1900, 1, 1)).Days
                [Byte](8) : Int(days) : Int(CInt(Math.Round((d - d.Date).TotalMilliseconds * 0.3)))
            Case Else
                Dim b As Byte() = Nothing
                If Not isNull Then b = If(c.Code = &HE7, Encoding.Unicode.GetBytes(SqlEngine.AsText(v)), SqlEngine.AsBytes(v))
                If c.Length = &HFFFF Then
                    If b Is Nothing Then Bytes(BitConverter.GetBytes(-1L)) : Exit Sub
                    Bytes(BitConverter.GetBytes(CLng(b.Length)))
                    If b.Length > 0 Then Int(b.Length) : Bytes(b)
                    Int(0)
                ElseIf b Is Nothing Then
                    [UShort](&HFFFF)
                Else
                    [UShort](b.Length) : Bytes(b)
                End If
        End Select
    End Sub
End Class

''' <summary>A result column: its TDS type (INTN, BITN, FLTN, DATETIMN, NVARCHAR, BIGVARBINARY) and its base table.</summary>
Public Class Column
    Public Name As String
    Public Code As Byte
    Public Length As Integer
    Public Identity As Boolean
    Public IsKey As Boolean
    Public NotNull As Boolean
    Public BaseTable As String
    Public BaseColumn As String
End Class
