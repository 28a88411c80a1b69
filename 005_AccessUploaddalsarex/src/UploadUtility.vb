''' <summary>
''' Sends the XML messages to the REST service at URL; the reply text of the last request is kept
''' in ResultValue (Nothing when the request failed).
''' </summary>
Public Class UploadUtility
    ''' <summary>
    ''' Base address that every path is appended to, so it ends with a slash.
    ''' </summary>
    Public Shared URL As String

    Public Shared ResultValue As String

    Public Shared Function GetXML(ByVal sPath As String, ByVal iTimeout As Integer) As String
        Return Send("GET", sPath, Nothing, iTimeout)
    End Function

    ''' <summary>
    ''' Posts the XML text (UTF-8) and returns the reply, or Nothing on any failure.
    ''' </summary>
    Public Shared Function POSTData(ByVal sPath As String, ByVal sXml As String, ByVal iTimeout As Integer) As String
        Return Send("POST", sPath, sXml, iTimeout)
    End Function

    Private Shared Function Send(ByVal sMethod As String, ByVal sPath As String, ByVal sXml As String, ByVal iTimeout As Integer) As String
        ResultValue = Nothing
        Try
            Dim req = CType(WebRequest.Create(URL & sPath), HttpWebRequest)
            req.Method = sMethod
            req.Timeout = iTimeout
            If sXml IsNot Nothing Then
                Dim bs() As Byte = Encoding.UTF8.GetBytes(sXml)
                req.ContentType = "text/xml; charset=utf-8"
                Using s = req.GetRequestStream()
                    s.Write(bs, 0, bs.Length)
                End Using
            End If
            Using res = CType(req.GetResponse(), HttpWebResponse), sr As New StreamReader(res.GetResponseStream(), Encoding.UTF8)
                ResultValue = sr.ReadToEnd()
            End Using
        Catch ex As Exception
        End Try
        Return ResultValue
    End Function
End Class
