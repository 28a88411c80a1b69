Imports System.IO

Public Class SettingsTests

    ''' <summary>
    ''' Each test gets its own settings file under a GUID name in the temp folder, and
    ''' ModMain.gXMLSettingFile is pointed at it.
    ''' </summary>
    Private Shared Function WriteXml(sXml As String) As String
        Dim f As String = Path.Combine(Path.GetTempPath(), "ci-" & Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(f, sXml)
        Return f
    End Function

    <Fact>
    Public Sub Card3500SettingsGiveTheDatabaseDetail()
        ' Values/Main layout: DBAddr keeps its "host,port" form unchanged in ServerIP. LogMode 2
        ' becomes CheckType 2.
        ModMain.gXMLSettingFile = WriteXml("<Values><Main><DBMode>SQLServer</DBMode><DBAddr>127.0.0.1,1500</DBAddr>" &
            "<DatabaseName>Card9</DatabaseName><LogMode>2</LogMode><DBName>Admin</DBName><DBPW>pw</DBPW></Main></Values>")
        ModMain.gIsPOSSoftware = False
        Dim d As DBDetial = ModMain.GetDBDetialBySetting()
        Assert.False(ModMain.gIsAccess)
        Assert.Equal({"127.0.0.1,1500", "Card9", "Admin", "pw"}, {d.ServerIP, d.DBName, d.User, d.Password})
        Assert.Equal(2, d.CheckType)
    End Sub

    <Fact>
    Public Sub AccessModeAndMissingValuesKeepTheDefaults()
        ' Access mode with only LogMode given: ServerIP and DBName keep "(local)" and "CARD3500",
        ' and LogMode 0 gives CheckType 1.
        ModMain.gXMLSettingFile = WriteXml("<Values><Main><DBMode>Access</DBMode><LogMode>0</LogMode></Main></Values>")
        ModMain.gIsPOSSoftware = False
        Dim d As DBDetial = ModMain.GetDBDetialBySetting()
        Assert.True(ModMain.gIsAccess)
        Assert.Equal({"(local)", "CARD3500"}, {d.ServerIP, d.DBName})
        Assert.Equal(1, d.CheckType)
    End Sub

    <Fact>
    Public Sub PosSettingsDecryptTheLogin()
        ' The POS layout stores user and password DES-encrypted. The test encrypts them with the
        ' same DataTool.DES key to build the pipe-separated DBConn value: server, database, a
        ' flag, user, password.
        Dim des As New DataTool.DES With {.Key = "13711304"}
        ModMain.gXMLSettingFile = WriteXml("<System><Parameter><DBConn>127.0.0.1,1501|POS|1|" & des.Encrypt("sa") & "|" &
            des.Encrypt("secret") & "</DBConn></Parameter></System>")
        ' gIsPOSSoftware switches GetDBDetialBySetting to the System/Parameter layout. It is reset
        ' right after the call because it is shared with the other tests.
        ModMain.gIsPOSSoftware = True
        Dim d As DBDetial = ModMain.GetDBDetialBySetting()
        ModMain.gIsPOSSoftware = False
        Assert.False(ModMain.gIsAccess)
        Assert.Equal({"127.0.0.1,1501", "POS", "sa", "secret"}, {d.ServerIP, d.DBName, d.User, d.Password})
        Assert.Equal(2, d.CheckType)
    End Sub

End Class
