' Starts the application: Main reads connection details from Setting.xml, opens a SqlServer
' connection so its shared connection string can be handed to DBFactory, sets the record image
' folder, then shows the login dialog and returns whether login succeeded. Connection details are
' kept under the DBDetial key as Base64-encoded UTF-8 JSON, read by GetDBDetialBySetting and
' written from the shared gDBDetial by SaveDBDetialBySetting. Every settings call depends on
' gXMLSettingFile, which Main assigns first.
Imports System.Data.SqlClient
Imports DataTool
Imports ClownFish.Base

Module ModMain
    Public gXMLSettingFile As String
    Public gDBDetial As DBDetial
    Public gIsPOSSoftware As Boolean

    Public Function ToJSON(obj As Object) As String
        Return (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(obj)
    End Function
    Public Function FromJson(Of T)(sJson As String) As T
        Return (New System.Web.Script.Serialization.JavaScriptSerializer).Deserialize(Of T)(sJson)
    End Function

    ''' <summary>
    ''' 开始一个线程任务
    ''' </summary>
    ''' <param name="action"></param>
    ''' <remarks></remarks>
    Public Sub NewTask(action As Action)
        ' The started task is discarded, so callers cannot wait on it or see exceptions thrown by
        ' the action.
        System.Threading.Tasks.Task.Factory.StartNew(action)
    End Sub

    Public Function Main() As Boolean
        gXMLSettingFile = Application.StartupPath & "\Setting.xml"
        gDBDetial = GetDBDetialBySetting()
        ' The login reads the database through DBFactory: it gets the connection that SqlServer
        ' checks for the database Setting.xml names (Nothing when that fails).
        Using oSql As New SqlServer
            ' The stored CheckType is shifted down by one before the cast, so the default of 1
            ' becomes DBLogMode value 0.
            oSql.Connection(CType(gDBDetial.CheckType - 1, DBLogMode), gDBDetial.User, gDBDetial.Password, gDBDetial.DBName, gDBDetial.ServerIP)
        End Using
        ' Read through the type name after the Using block has disposed the instance, so the value
        ' comes from a shared member that outlives the connection object.
        DBFactory.connectionString = SqlServer.connectionString
        Dim sPath As String = GetXMLSettring("RecordImagePath")
        If String.IsNullOrEmpty(sPath) Then
            sPath = Application.StartupPath & "\RecordImage"
        End If
        ' A missing folder is not created; BLL.RecordImagePath then keeps whatever value it
        ' already had.
        If IO.Directory.Exists(sPath) Then
            BLL.RecordImagePath = sPath
        End If
        Dim frm As New FrmLogin
        frm.ShowDialog()
        Main = frm.IsLogin()
    End Function

    Public Function GetDBDetialBySetting() As DBDetial
        Dim sSetting As String = GetXMLSettring("DBDetial")
        Dim oDetial As New DBDetial
        oDetial.CheckType = 1
        oDetial.DBName = "Card3500"
        oDetial.ServerIP = "(local)"
        oDetial.User = "sa"
        oDetial.Password = "YOUR_DB_PASSWORD"
        ' Defaults are used when the key is absent, and the Catch below also returns them for bad
        ' Base64 or JSON, so a corrupt setting never stops startup.
        If String.IsNullOrEmpty(sSetting) Then Return oDetial
        Try
            Dim by As Byte() = Convert.FromBase64String(sSetting)
            sSetting = Text.Encoding.UTF8.GetString(by)
            If String.IsNullOrEmpty(sSetting) Then Return oDetial
            ' The deserialized object replaces the defaults entirely, so any field missing from
            ' the JSON gets its type's default rather than the values set above.
            oDetial = FromJson(Of DBDetial)(sSetting)
            Return oDetial
        Catch ex As Exception
            Return oDetial
        End Try
    End Function
    Public Sub SaveDBDetialBySetting()
        Dim by As Byte() = Text.Encoding.UTF8.GetBytes(ToJSON(gDBDetial))
        SaveXMLSettring("DBDetial", Convert.ToBase64String(by))
    End Sub
    ''' <summary>
    ''' 在配置文件中读设置内容
    ''' </summary>
    ''' <param name="sKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXMLSettring(sKey As String) As String
        Dim xml As New DataTool.XMLOpt
        ' A missing file yields an empty string, the same result as a missing key.
        If System.IO.File.Exists(gXMLSettingFile) = False Then
            Return String.Empty
        End If
        xml.LoadXMLOnFile(gXMLSettingFile)
        xml.SelectDocumentElement("Setting")
        xml.SelectElement("Values")
        Dim sValue As String = xml.GetValue(sKey, "")
        xml = Nothing
        Return sValue
    End Function
    ''' <summary>
    ''' 保存配置到xml文件
    ''' </summary>
    ''' <param name="sKey"></param>
    ''' <param name="sValue"></param>
    ''' <remarks></remarks>
    Public Sub SaveXMLSettring(sKey As String, sValue As String)
        Dim xml As New DataTool.XMLOpt
        ' The existing file is loaded only when present, so saving one key keeps the other stored
        ' values.
        If System.IO.File.Exists(gXMLSettingFile) Then
            xml.LoadXMLOnFile(gXMLSettingFile)
        End If
        xml.SelectDocumentElement("Setting")
        xml.SelectElement("Values")
        xml.SetValue(sKey, sValue)
        xml.Save(gXMLSettingFile)
        xml = Nothing
    End Sub

    Public Sub MsgBoxTip(sTxt As String)
        MsgBox(sTxt, MsgBoxStyle.Information, "提示")
    End Sub
    Public Sub MsgBoxErr(sErr As String)
        MsgBox(sErr, MsgBoxStyle.Critical, "错误")
    End Sub

End Module
