' Starts the application and provides helpers shared across it. Main builds the settings path from
' the startup folder and loads the connection details. It then sets DBFactory's connection string
' and shows the login form, returning whether the login succeeded. Connection details are kept in
' the XML settings file under the key DBDetial as Base64-encoded UTF-8 JSON. GetDBDetialBySetting
' reads them and SaveDBDetialBySetting writes them, both through the globals gDBDetial and
' gXMLSettingFile, so gXMLSettingFile must be set before either runs. The other helpers wrap JSON
' serialization, background tasks, message boxes and JPEG re-encoding of images to URL-encoded
' Base64.
Imports DataTool
Imports System.IO
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.Script.Serialization

Module ModMain

    Public gXMLSettingFile As String
    Public gDBDetial As DBDetial
    Public gIsPOSSoftware As Boolean
    Public Function ToJSON(ByVal obj As Object) As String
        Dim jst As New JavaScriptSerializer()
        Return jst.Serialize(obj)
    End Function

    Public Function FromJson(Of T)(ByVal sJson As String) As T
        Dim jst As New JavaScriptSerializer()
        Return jst.Deserialize(Of T)(sJson)
    End Function

    ''' <summary>
    ''' Returns at once; the started task is not kept, so callers cannot wait on it or observe its
    ''' exceptions.
    ''' </summary>
    Public Sub NewTask(ByVal action As System.Action)
        System.Threading.Tasks.Task.Factory.StartNew(action)
    End Sub

    Public Function Main() As Boolean
        gXMLSettingFile = Application.StartupPath & "\Setting.xml"
        gDBDetial = GetDBDetialBySetting()
        ' The login reads the card database through DBFactory, with the connection Setting.xml names.
        DBFactory.connectionString = DBFactory.GetLoginValidate(CType(gDBDetial.CheckType - 1, DBFactory.DBLogMode), gDBDetial.User, gDBDetial.Password, gDBDetial.ServerIP).SF(gDBDetial.DBName)
        Dim frm As New FrmLogin
        frm.ShowDialog()
        ' ShowDialog blocks until the form closes, so IsLogin is read only after the user
        ' finishes.
        Return frm.IsLogin()
    End Function
    ''' <summary>
    ''' A missing, empty, non-Base64 or unparsable setting falls back to the built-in defaults
    ''' instead of throwing.
    ''' </summary>
    Public Function GetDBDetialBySetting() As DBDetial
        Dim sVal = GetXMLSettring("DBDetial")
        Dim def = New DBDetial()
        def.CheckType = 1
        def.DBName = "Card3500"
        def.ServerIP = "(local)"
        def.User = "sa"
        def.Password = "123"
        If String.IsNullOrEmpty(sVal) Then
            Return def
        Else
            Try
                Dim bVals = System.Convert.FromBase64String(sVal)
                sVal = System.Text.Encoding.UTF8.GetString(bVals)
                If String.IsNullOrEmpty(sVal) Then
                    Return def
                Else
                    Dim v = FromJson(Of DBDetial)(sVal)
                    Return v
                End If
            Catch ex As Exception
                Return def
            End Try
        End If
    End Function
    Public Sub SaveDBDetialBySetting()
        Dim bVals = System.Text.Encoding.UTF8.GetBytes(ToJSON(gDBDetial))
        Dim sVals = System.Convert.ToBase64String(bVals)
        SaveXMLSettring("DBDetial", sVals)
    End Sub
    Public Function GetXMLSettring(ByVal sKey As String) As String
        Dim xmlOpt As New XMLOpt
        ' Without a settings file every key reads as empty, which sends GetDBDetialBySetting to
        ' its defaults.
        If System.IO.File.Exists(gXMLSettingFile) = False Then
            Return String.Empty
        End If
        xmlOpt.LoadXMLOnFile(gXMLSettingFile)
        xmlOpt.SelectDocumentElement("Setting")
        xmlOpt.SelectElement("Values")
        Dim sVal = xmlOpt.GetValue(sKey, "")
        xmlOpt = Nothing
        Return sVal
    End Function
    Public Sub SaveXMLSettring(ByVal sKey As String, ByVal sValue As String)
        Dim xmlOpt As New XMLOpt
        ' When the file is absent, loading is skipped and the key is written into a fresh XMLOpt
        ' before saving to the same path.
        If System.IO.File.Exists(gXMLSettingFile) Then
            xmlOpt.LoadXMLOnFile(gXMLSettingFile)
        End If
        xmlOpt.SelectDocumentElement("Setting")
        xmlOpt.SelectElement("Values")
        xmlOpt.SetValue(sKey, sValue)
        xmlOpt.Save(gXMLSettingFile)
        xmlOpt = Nothing
    End Sub

    Public Sub MsgBoxTip(ByVal sTxt As String)
        MsgBox(sTxt, MsgBoxStyle.Information, "提示")
    End Sub
    Public Sub MsgBoxErr(ByVal sErr As String)
        MsgBox(sErr, MsgBoxStyle.Critical, "错误")
    End Sub

    ''' <summary>
    ''' Re-encodes any image Bitmap can read as JPEG, then Base64-encodes it; URL-encoding escapes
    ''' the +, / and = characters Base64 can contain. A missing file yields an empty string.
    ''' </summary>
    Public Function FileToBase64(ByVal sFile As String) As String
        If System.IO.File.Exists(sFile) = False Then Return String.Empty
        Dim bs = System.IO.File.ReadAllBytes(sFile)
        Dim image = Bitmap.FromStream(New MemoryStream(bs))
        Dim ims = New MemoryStream()
        image.Save(ims, ImageFormat.Jpeg)
        Dim arr() As Byte = ims.GetBuffer()
        Return HttpUtility.UrlEncode(System.Convert.ToBase64String(arr))
    End Function

    ''' <summary>
    ''' Same conversion as the file overload, but from bytes already in memory.
    ''' </summary>
    Public Function FileToBase64(ByVal b() As Byte) As String
        Dim image = Bitmap.FromStream(New MemoryStream(b))
        Dim ims = New MemoryStream()
        image.Save(ims, ImageFormat.Jpeg)
        Dim arr() As Byte = ims.GetBuffer()
        Return HttpUtility.UrlEncode(System.Convert.ToBase64String(arr))
    End Function

End Module
