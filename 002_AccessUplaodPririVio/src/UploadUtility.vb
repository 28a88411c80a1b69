' Posts form fields to the server and turns the reply into a ServerResult. POSTData prefixes the
' shared URL, which must be set beforehand, and keeps the raw reply in ResultJSON. It expects XML
' whose text content is JSON for either one ResultDetial or an array of them.
Imports System.IO.Compression
Imports System.Text
Imports System.Net

Public Class UploadUtility

    Public Shared URL As String
    Public Shared ResultJSON As String
    Public Const TestWEBAddr As String = "http://203.0.113.10:8081/testInterface/Pages/SMZ/"
    Public Const WEBAddr As String = "http://203.0.113.11:8081/Interface/Pages/SMZ/"

    Public Shared Function POSTData(sURL As String, ByVal par As Dictionary(Of String, String), Optional ByVal iTimeout As Integer = 15000) As ServerResult
        ' Cleared first so that a failed call leaves no earlier reply in ResultJSON.
        ResultJSON = String.Empty
        '统一后台地址
        sURL = URL & sURL

        Try
            Using response As HttpWebResponse = HttpWebResponseUtility.CreatePostHttpResponse(sURL, iTimeout, String.Empty, par, System.Text.Encoding.UTF8, Nothing)
                ' Decodes with the charset the server declared, or UTF-8 when none is declared.
                Dim sRes As String = HttpWebResponseUtility.GetResponseAsString(response, HttpWebResponseUtility.GetResponseEncoding(response))
                ResultJSON = sRes
                Dim s As ServerResult = Nothing
                If Len(sRes) > 0 Then
                    Dim x As New Xml.XmlDocument
                    x.LoadXml(sRes)
                    ' InnerText joins all text nodes, so the JSON is taken from the XML wrapper
                    ' whatever its element names. A single object is wrapped in a one-element
                    ' array, so callers always read s.Result.
                    Dim rs As String = x.InnerText
                    Try
                        s = New ServerResult
                        If rs.StartsWith("[") Then
                            s.Result = FromJson(Of ResultDetial())(rs)
                        Else
                            Dim ds As ResultDetial = FromJson(Of ResultDetial)(rs)
                            ReDim s.Result(0)
                            s.Result(0) = ds
                        End If


                        Return s
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End If
            End Using
        Catch ex As Exception
            ' Network, XML and JSON failures and an empty reply all come back as Nothing rather
            ' than as an exception.
            Return Nothing
        End Try

        Return Nothing
    End Function

End Class
