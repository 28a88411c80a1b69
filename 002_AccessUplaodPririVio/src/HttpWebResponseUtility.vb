''' <summary>
''' Posts to a web API and reads its reply, in the three forms the uploaders call: a form post
''' (key=value pairs, values sent as the caller gives them), a multipart post with files, and a post
''' of a raw body with the pairs in the query string. Cookies, when given, go with the request.
''' A reply with an error status is returned like any other, so callers can read its StatusCode.
''' </summary>
Public Class HttpWebResponseUtility

    ''' <summary>
    ''' Form post: JoinParameters builds the body and requestEncoding turns it into bytes. A Nothing
    ''' dictionary gives an empty body with Content-Length 0.
    ''' </summary>
    Public Shared Function CreatePostHttpResponse(ByVal url As String, ByVal timeout As Integer, ByVal userAgent As String, ByVal parameters As IDictionary(Of String, String),
                                                  ByVal requestEncoding As Text.Encoding, ByVal cookies As Net.CookieCollection) As Net.HttpWebResponse
        Dim request = CreateRequest(url, timeout, userAgent, cookies)
        request.ContentType = "application/x-www-form-urlencoded"
        Return Send(request, requestEncoding.GetBytes(JoinParameters(parameters)))
    End Function

    Public Shared Function CreatePostHttpResponse(ByVal url As String, ByVal timeout As Integer, ByVal userAgent As String, ByVal parameters As IDictionary(Of String, String),
                                                  ByVal files As IDictionary(Of String, FileItem), ByVal requestEncoding As Text.Encoding, ByVal cookies As Net.CookieCollection) As Net.HttpWebResponse
        Dim request = CreateRequest(url, timeout, userAgent, cookies)
        ' The boundary is "----" followed by the current tick count in lowercase hex, so each call
        ' gets a different one.
        Dim boundary As String = "----" & DateTime.Now.Ticks.ToString("x")
        request.ContentType = "multipart/form-data; boundary=" & boundary
        ' The whole body is built in memory first, so Send knows its length and can set
        ' ContentLength before it writes.
        Using body As New IO.MemoryStream
            ' Only the part headers and delimiters go through requestEncoding. File bytes are
            ' written directly at the GetContent step, so they are sent unchanged.
            Dim write = Sub(s As String)
                            Dim b = requestEncoding.GetBytes(s)
                            body.Write(b, 0, b.Length)
                        End Sub
            If parameters IsNot Nothing Then
                For Each kv In parameters
                    ' A text part is a delimiter line, its Content-Disposition, a blank line, then
                    ' the value and a CRLF.
                    write(String.Format("--{0}{1}Content-Disposition: form-data; name=""{2}""{1}{1}{3}{1}", boundary, vbCrLf, kv.Key, kv.Value))
                Next
            End If
            ' Unlike parameters, files is enumerated with no Nothing check, so callers must pass a
            ' dictionary, which may be empty.
            For Each kv In files
                write(String.Format("--{0}{1}Content-Disposition: form-data; name=""{2}""; filename=""{3}""{1}Content-Type: {4}{1}{1}",
                                    boundary, vbCrLf, kv.Key, kv.Value.GetFileName(), kv.Value.GetMimeType()))
                Dim content = kv.Value.GetContent()
                body.Write(content, 0, content.Length)
                ' This CRLF ends the file's content before the next delimiter line begins.
                write(vbCrLf)
            Next
            ' The delimiter with a trailing "--" closes the multipart body after the last part.
            write("--" & boundary & "--" & vbCrLf)
            Return Send(request, body.ToArray())
        End Using
    End Function

    Public Shared Function CreatePostHttpResponse(ByVal url As String, ByVal timeout As Integer, ByVal userAgent As String, ByVal parameters As IDictionary(Of String, String),
                                                  ByVal body As String, ByVal requestEncoding As Text.Encoding, ByVal cookies As Net.CookieCollection) As Net.HttpWebResponse
        If parameters IsNot Nothing AndAlso parameters.Count > 0 Then
            url &= If(url.Contains("?"), "&", "?") & JoinParameters(parameters)
        End If
        Dim request = CreateRequest(url, timeout, userAgent, cookies)
        request.ContentType = "application/json"
        ' A Nothing body is sent as zero bytes.
        Return Send(request, requestEncoding.GetBytes(If(body, String.Empty)))
    End Function

    ''' <summary>
    ''' Disposing the reader also closes the response stream, so a response can be read only once.
    ''' GetResponseEncoding gives the encoding that matches the reply.
    ''' </summary>
    Public Shared Function GetResponseAsString(ByVal response As Net.HttpWebResponse, ByVal encoding As Text.Encoding) As String
        Using reader As New IO.StreamReader(response.GetResponseStream(), encoding)
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' The charset the server declared in its Content-Type, or UTF-8 when it declared none. Without
    ''' one, CharacterSet is empty or a Latin-1 default.
    ''' </summary>
    Public Shared Function GetResponseEncoding(ByVal response As Net.HttpWebResponse) As Text.Encoding
        ' Example: "text/html; charset=gb2312" gives GB2312, and "application/json" gives UTF-8. A
        ' charset name that Encoding does not know makes GetEncoding throw.
        If If(response.ContentType, "").IndexOf("charset", StringComparison.OrdinalIgnoreCase) < 0 OrElse String.IsNullOrEmpty(response.CharacterSet) Then Return Text.Encoding.UTF8
        Return Text.Encoding.GetEncoding(response.CharacterSet)
    End Function

    Private Shared Function CreateRequest(ByVal url As String, ByVal timeout As Integer, ByVal userAgent As String, ByVal cookies As Net.CookieCollection) As Net.HttpWebRequest
        ' A URL that is not http or https yields another WebRequest type, and DirectCast then
        ' throws.
        Dim request = DirectCast(Net.WebRequest.Create(url), Net.HttpWebRequest)
        request.Method = "POST"
        request.Timeout = timeout
        If Not String.IsNullOrEmpty(userAgent) Then request.UserAgent = userAgent
        If cookies IsNot Nothing Then
            ' Each request gets a fresh container, so cookies are not carried between calls unless
            ' the caller passes them again.
            request.CookieContainer = New Net.CookieContainer()
            request.CookieContainer.Add(cookies)
        End If
        Return request
    End Function

    Private Shared Function JoinParameters(ByVal parameters As IDictionary(Of String, String)) As String
        If parameters Is Nothing Then Return String.Empty
        ' Example: {a: "1", b: "x"} gives "a=1&b=x", with pairs in the dictionary's enumeration
        ' order.
        Return String.Join("&", parameters.Select(Function(kv) kv.Key & "=" & kv.Value))
    End Function

    Private Shared Function Send(ByVal request As Net.HttpWebRequest, ByVal data As Byte()) As Net.HttpWebResponse
        ' ContentLength has to be set before GetRequestStream is called, and exactly this many
        ' bytes are then written.
        request.ContentLength = data.Length
        Using stream = request.GetRequestStream()
            stream.Write(data, 0, data.Length)
        End Using
        Try
            ' GetResponse throws WebException on 4xx and 5xx statuses. The filter returns those
            ' replies and lets failures with no response, such as a timeout, propagate. The caller
            ' owns the returned response.
            Return DirectCast(request.GetResponse(), Net.HttpWebResponse)
        Catch ex As Net.WebException When ex.Response IsNot Nothing
            Return DirectCast(ex.Response, Net.HttpWebResponse)
        End Try
    End Function

End Class
