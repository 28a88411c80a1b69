' Stand-in for the uploaders' web services: a small HTTP server on 127.0.0.1 (HttpListener).
' Each part's API sits under its own path prefix (/002/, /003/, ...) in its own file (ApiNNN.vb).
' Every request received is printed and kept; GET /received lists them all.
Module Program

    ''' <summary>What the stand-in received, one line per request, in order.</summary>
    Public ReadOnly Received As New List(Of String)

    Sub Main(args As String())
        Dim port As Integer = 8090
        Dim i = Array.IndexOf(args, "--port")
        If i >= 0 AndAlso i + 1 < args.Length Then port = CInt(args(i + 1))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("WebService stand-in listening on http://127.0.0.1:" & port & "/")
        Do
            Dim ctx = listener.GetContext()
            Try
                Serve(ctx)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try
        Loop
    End Sub

    Private Sub Serve(ctx As HttpListenerContext)
        Dim req As New Request(ctx.Request)
        Dim path = ctx.Request.Url.AbsolutePath
        Dim reply As Reply
        If path = "/received" Then
            SyncLock Received
                reply = New Reply(String.Join(vbLf, Received), "text/plain")
            End SyncLock
        Else
            Dim line = ctx.Request.HttpMethod & " " & ctx.Request.RawUrl & " " & req.Summary()
            Console.WriteLine(line)
            SyncLock Received
                Received.Add(line)
            End SyncLock
            Dim part = If(path.Length >= 5, path.Substring(0, 5), path)
            req.Path = path.Substring(part.Length)
            Select Case part
                Case "/002/" : reply = Api002.Handle(req)
                Case "/003/" : reply = Api003.Handle(req)
                Case "/004/" : reply = Api004.Handle(req)
                Case "/005/" : reply = Api005.Handle(req)
                Case Else : reply = New Reply(404, "no such API: " & path, "text/plain")
            End Select
        End If
        Dim res = ctx.Response
        res.StatusCode = reply.Status
        res.ContentType = reply.ContentType & "; charset=utf-8"
        If reply.SetCookie IsNot Nothing Then res.Headers.Add("Set-Cookie", reply.SetCookie)
        Dim b = Encoding.UTF8.GetBytes(reply.Body)
        res.ContentLength64 = b.Length
        res.OutputStream.Write(b, 0, b.Length)
        res.Close()
    End Sub

End Module

''' <summary>One request as the APIs read it: form fields (url-encoded or multipart), files, query, raw body, cookies.</summary>
Public Class Request
    Public Path As String
    Public ReadOnly Body As String
    Public ReadOnly Form As New Dictionary(Of String, String)
    Public ReadOnly Files As New Dictionary(Of String, Byte())
    Public ReadOnly Query As New Dictionary(Of String, String)
    Public ReadOnly Cookies As New Dictionary(Of String, String)

    Public Sub New(r As HttpListenerRequest)
        Dim raw() As Byte
        Using ms As New IO.MemoryStream()
            r.InputStream.CopyTo(ms)
            raw = ms.ToArray()
        End Using
        Body = Encoding.UTF8.GetString(raw)
        For Each k As String In r.QueryString.Keys
            If k IsNot Nothing Then Query(k) = r.QueryString(k)
        Next
        For Each c As Cookie In r.Cookies
            Cookies(c.Name) = c.Value
        Next
        Dim ct = If(r.ContentType, "")
        If ct.StartsWith("application/x-www-form-urlencoded") Then
            ParseForm(Body)
        ElseIf ct.StartsWith("multipart/form-data") Then
            ParseMultipart(raw, ct.Substring(ct.IndexOf("boundary=") + 9).Trim(""""c))
        End If
    End Sub

    Private Sub ParseForm(s As String)
        For Each pair In s.Split("&"c)
            If pair = "" Then Continue For
            Dim eq = pair.IndexOf("="c)
            Dim k = If(eq < 0, pair, pair.Substring(0, eq))
            Form(Web.HttpUtility.UrlDecode(k)) = If(eq < 0, "", Web.HttpUtility.UrlDecode(pair.Substring(eq + 1)))
        Next
    End Sub

    Private Sub ParseMultipart(raw As Byte(), boundary As String)
        ' Latin-1 keeps one char per byte, so file bytes come back unchanged.
        Dim latin = Encoding.GetEncoding(28591)
        Dim text = latin.GetString(raw)
        For Each section In text.Split({"--" & boundary}, StringSplitOptions.None)
            Dim headEnd = section.IndexOf(vbCrLf & vbCrLf)
            If headEnd < 0 Then Continue For
            Dim head = section.Substring(0, headEnd)
            Dim content = section.Substring(headEnd + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            Dim name = Between(head, "name=""", """")
            If name Is Nothing Then Continue For
            If head.Contains("filename=""") Then
                Files(name) = latin.GetBytes(content)
            Else
                Form(name) = Encoding.UTF8.GetString(latin.GetBytes(content))
            End If
        Next
    End Sub

    Private Shared Function Between(s As String, a As String, b As String) As String
        Dim i = s.IndexOf(a)
        If i < 0 Then Return Nothing
        i += a.Length
        Return s.Substring(i, s.IndexOf(b, i) - i)
    End Function

    ''' <summary>What was received, for the log: form fields (long values cut), files with their sizes, or the raw body.</summary>
    Public Function Summary() As String
        If Form.Count = 0 AndAlso Files.Count = 0 Then Return Body
        Dim parts = Form.Select(Function(kv) kv.Key & "=" & If(kv.Value.Length > 300, kv.Value.Substring(0, 300) & "…", kv.Value)).ToList()
        parts.AddRange(Files.Select(Function(kv) kv.Key & "=<file " & kv.Value.Length & " bytes>"))
        Return String.Join(" ", parts)
    End Function
End Class

''' <summary>The answer an API gives: status, body, content type and an optional Set-Cookie header.</summary>
Public Class Reply
    Public Status As Integer = 200
    Public Body As String
    Public ContentType As String
    Public SetCookie As String

    Public Sub New(body As String, Optional contentType As String = "application/json")
        Me.Body = body
        Me.ContentType = contentType
    End Sub

    Public Sub New(status As Integer, body As String, Optional contentType As String = "application/json")
        Me.New(body, contentType)
        Me.Status = status
    End Sub
End Class
