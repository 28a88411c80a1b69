''' <summary>
''' Posts form data to a web service rooted at the shared URL and turns each JSON reply into a
''' Model.ServerResult. LoginWeb must run first. It posts the credentials with bIsLogin set, which
''' clears any earlier cookies, then rebuilds mLoginCookies from the reply's Set-Cookie header. Both
''' POSTData overloads send those cookies, so later calls share the login session through this
''' shared state. ResultJSON keeps the raw text of the most recent reply, whatever its status.
''' </summary>
Public Class UploadUtility

    Public Shared URL As String
    Public Shared User As String
    Public Shared Password As String
    Private Shared mLoginCookies As Net.CookieCollection
    Public Shared ResultJSON As String

    ''' <summary>
    ''' 登录web
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoginWeb() As Boolean
        ' sysTime is the local clock formatted as yyyyMMddHHmmss, for example 20240102030405 style
        ' digits with no separators.
        Dim loginInfo As New Model.LoginUserInfo With {.loginId = User,
                                                       .loginPwd = Password,
                                                       .sysTime = Now.ToString("yyyyMMddHHmmss")}

        Dim oJson = ModMain.ToJSON(loginInfo)
        Dim par As New Dictionary(Of String, String)(1)
        par.Add("User", oJson)
        ' Passing True makes POSTData drop old cookies and put the Set-Cookie header into
        ' res.results instead of the parsed result text.
        Dim res = POSTData("/login.json", par, True)
        If res Is Nothing Then
            Return False
        End If

        ' The server marks a successful login with the first result code "1"; any other code
        ' leaves the old cookies cleared.
        If res.resultCodes(0).code = "1" Then
            ' Each ";" part is a name=value pair. The value keeps everything after the first "=",
            ' so "a=b=c" gives name a and value b=c. Parts with no "=" are skipped.
            Dim vars = res.results.SplitTrim(";")
            mLoginCookies = New Net.CookieCollection()
            For Each var In vars
                If var.IndexOf("=") < 0 Then
                    Continue For
                End If
                Dim name = var.Substring(0, var.IndexOf("="))
                Dim value = var.Substring(name.Length + 1)
                name = name.Trim()
                ' Path and Domain are cookie attributes, not cookies, so they are not added.
                If name.IsSame("Path") Or name.IsSame("Domain") Then
                Else
                    Dim co As New Net.Cookie(name, value, "/", "203.0.113.10")
                    mLoginCookies.Add(co)
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing on a non-OK status or on any exception, including timeouts after 15000 ms. A
    ''' relative sURL such as "/login.json" is appended to URL.
    ''' </summary>
    Public Shared Function POSTData(ByVal sURL As String, ByVal par As Dictionary(Of String, String), Optional bIsLogin As Boolean = False) As Model.ServerResult
        If bIsLogin Then
            mLoginCookies = Nothing
        End If
        sURL = URL & sURL
        Try
            Using rep As Net.HttpWebResponse = HttpWebResponseUtility.CreatePostHttpResponse(sURL, _
                                      15000,
                                     String.Empty, _
                                     par, System.Text.Encoding.UTF8, mLoginCookies)
                Dim json As String = HttpWebResponseUtility.GetResponseAsString(rep, HttpWebResponseUtility.GetResponseEncoding(rep))
                ResultJSON = json
                Dim r As Model.ServerResult = Nothing
                ' An empty body leaves r as Nothing, so callers must allow a Nothing result even
                ' on an OK status.
                If Len(json) > 0 Then
                    r = FromJson(Of Model.ServerResult)(json)
                    r.CreateResultCodes()
                End If

                If rep.StatusCode = Net.HttpStatusCode.OK Then
                    If bIsLogin Then
                        r.results = rep.Headers("Set-Cookie")
                    End If
                    Return r
                Else
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This multipart overload also uploads files and always sends the current mLoginCookies, never
    ''' resetting them.
    ''' </summary>
    Public Shared Function POSTData(ByVal sURL As String, ByVal par As Dictionary(Of String, String), ByVal parfile As Dictionary(Of String, FileItem)) As Model.ServerResult
        sURL = URL & sURL
        Try
            Using rep As Net.HttpWebResponse = HttpWebResponseUtility.CreatePostHttpResponse(sURL, _
                                    15000,
                                     String.Empty, _
                                     par, parfile, System.Text.Encoding.UTF8, mLoginCookies)
                Dim json As String = HttpWebResponseUtility.GetResponseAsString(rep, HttpWebResponseUtility.GetResponseEncoding(rep))
                ResultJSON = json
                Dim r As Model.ServerResult = Nothing
                If Len(json) > 0 Then
                    r = FromJson(Of Model.ServerResult)(json)
                    r.CreateResultCodes()
                End If
                If rep.StatusCode = Net.HttpStatusCode.OK Then
                    Return r
                Else
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
