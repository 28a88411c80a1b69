' Holds the program's shared startup state and helpers: the Setting.xml path, the database details
' read from it, and JSON, settings, message box and image-encoding utilities. Main must run first,
' because it sets gXMLSettingFile, which GetXMLSettring and SaveXMLSettring read. It then loads
' gDBDetial, calls SqlServer.Connection with those details, hands SqlServer.connectionString to
' DBFactory, and shows the login form. Database details are kept in the settings file as Base64 of
' UTF-8 JSON, written by SaveDBDetialBySetting and read back by GetDBDetialBySetting.
Imports DataTool
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization

Module ModMain
    Public gXMLSettingFile As String
    Public gDBDetial As DBDetial
    Public gIsPOSSoftware As Boolean

    Public Function ToJSON(ByVal obj As Object) As String
        Dim ser As New JavaScriptSerializer
        Return ser.Serialize(obj)
    End Function

    Public Function FromJson(Of T)(ByVal sJson As String) As T
        Dim ser As New JavaScriptSerializer
        Return ser.Deserialize(Of T)(sJson)
    End Function

    Public Sub NewTask(ByVal action As Action)
        ' The returned Task is discarded, so callers cannot wait on the action or observe its
        ' exceptions.
        Task.Factory.StartNew(action)
    End Sub

    Public Function Main() As Boolean
        gXMLSettingFile = Application.StartupPath & "\Setting.xml"
        gDBDetial = GetDBDetialBySetting()
        ' The login reads the database through DBFactory: it gets the connection that SqlServer
        ' checks for the database Setting.xml names (Nothing when that fails).
        Using oSql As New SqlServer
            ' CheckType is stored one higher than DBLogMode, so 1 maps to OnWindows and 2 to
            ' OnSQLServer; the default of 1 therefore selects Windows login.
            oSql.Connection(CType(gDBDetial.CheckType - 1, DBLogMode), gDBDetial.User, gDBDetial.Password, gDBDetial.DBName, gDBDetial.ServerIP)
        End Using
        DBFactory.connectionString = SqlServer.connectionString

        Dim loginForm As New FrmLogin
        loginForm.ShowDialog()

        ' The caller receives the form's IsLogin result only after the modal dialog has closed.
        Return loginForm.IsLogin()
    End Function

    Public Function GetDBDetialBySetting() As DBDetial

        Dim sValue As String = GetXMLSettring("DBDetial")
        Dim d As New DBDetial
        d.CheckType = 1
        d.DBName = "Card3500"
        d.ServerIP = "(local)"
        d.User = "sa"
        d.Password = "123"
        ' Built-in defaults are returned when the key is absent or empty, when the decoded text is
        ' empty, or when Base64 or JSON parsing throws. A malformed setting therefore falls back
        ' to the defaults instead of failing.
        If String.IsNullOrEmpty(sValue) Then
            Return d
        Else
            Try
                Dim b() As Byte = Convert.FromBase64String(sValue)
                sValue = Encoding.UTF8.GetString(b)
                If String.IsNullOrEmpty(sValue) Then
                    Return d
                End If
                d = FromJson(Of DBDetial)(sValue)
                Return d
            Catch ex As Exception

                Return d
            End Try
        End If

    End Function

    Public Sub SaveDBDetialBySetting()
        Dim s As String = ToJSON(gDBDetial)
        Dim b() As Byte = Encoding.UTF8.GetBytes(s)
        SaveXMLSettring("DBDetial", Convert.ToBase64String(b))
    End Sub

    Public Function GetXMLSettring(ByVal sKey As String) As String
        Dim o As New XMLOpt

        If File.Exists(gXMLSettingFile) = False Then
            Return String.Empty
        End If

        o.LoadXMLOnFile(gXMLSettingFile)
        o.SelectDocumentElement("Setting")
        o.SelectElement("Values")
        Dim sValue As String = o.GetValue(sKey, "")
        o = Nothing
        Return sValue
    End Function

    Public Sub SaveXMLSettring(ByVal sKey As String, ByVal sValue As String)
        Dim o As New XMLOpt

        If File.Exists(gXMLSettingFile) Then
            o.LoadXMLOnFile(gXMLSettingFile)
        End If
        o.SelectDocumentElement("Setting")
        o.SelectElement("Values")

        o.SetValue(sKey, sValue)
        o.Save(gXMLSettingFile)
        o = Nothing
    End Sub

    Public Sub MsgBoxTip(ByVal sTxt As String)
        MsgBox(sTxt, MsgBoxStyle.Information, "提示")
    End Sub

    Public Sub MsgBoxErr(ByVal sErr As String)
        MsgBox(sErr, MsgBoxStyle.Critical, "错误")
    End Sub


    Public Function FileToBase64(ByVal sFile As String) As String
        If File.Exists(sFile) = False Then
            Return String.Empty
        End If
        ' The image is decoded and re-encoded as JPEG whatever its original format. The Base64
        ' text is then URL-encoded, so characters such as + and / become percent escapes.
        Dim bmp As Image = Image.FromStream(New MemoryStream(File.ReadAllBytes(sFile)))
        Dim memoryStream As New MemoryStream
        bmp.Save(memoryStream, Imaging.ImageFormat.Jpeg)
        bmp.Dispose()
        Return HttpUtility.UrlEncode(Convert.ToBase64String(memoryStream.ToArray))
    End Function

    Public Function FileToBase64(b() As Byte) As String
        Dim bmp As Image = Image.FromStream(New MemoryStream(b))
        Dim memoryStream As New MemoryStream
        bmp.Save(memoryStream, Imaging.ImageFormat.Jpeg)
        b = memoryStream.ToArray
        Return HttpUtility.UrlEncode(Convert.ToBase64String(b))
    End Function

End Module
