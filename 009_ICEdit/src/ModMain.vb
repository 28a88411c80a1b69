Imports DataTool
Imports QuabeRix

Module ModMain

#Region " Base64 编码 解码 "
    ''' <summary>
    ''' The ASCII bytes of this constant are the key for both DecodeByte and EncodeByte, so data
    ''' encoded under one value only decodes under the same value.
    ''' </summary>
    Public Const BASE64Key As String = "CHANGEME"
    Public Function DecodeByte(ByVal sBase64 As String) As Byte()

        Dim oDES As New DES_y
        Dim bKey() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(BASE64Key)

        oDES.InitializeKey(bKey, 0)

        Dim bDecode() As Byte = Convert.FromBase64String(sBase64)

        ' UBound + 1 is the array length; for an empty array UBound is -1, which gives a length of
        ' 0.
        oDES.DecryptAnyLength(bDecode, (UBound(bDecode) + 1), 0)

        bDecode = oDES.GetPlaintextAnyLength()

        Return bDecode
    End Function
    Public Function EncodeByte(sData As String) As String
        Return EncodeByte(System.Text.ASCIIEncoding.ASCII.GetBytes(sData))
    End Function
    Public Function EncodeByte(bData As Byte()) As String

        Dim oDES As New DES_y
        Dim bKey() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(BASE64Key)

        oDES.InitializeKey(bKey, 0)
        oDES.EncryptAnyLength(bData, (UBound(bData) + 1), 0)

        ' bKey is reused to hold the ciphertext, which is then Base64-encoded so it can travel as
        ' text.
        bKey = oDES.GetCiphertextAnyLength()

        Return Convert.ToBase64String(bKey)
    End Function
#End Region

#Region " 后台任务处理 "

    Public Sub NewTask(Action As Action)
        ' The action runs on a thread-pool task and the call returns at once. Nothing waits on or
        ' observes the task, so callers must catch their own errors.
        Task.Factory.StartNew(Action)
    End Sub

#End Region

#Region " 程序入口 "

    Public gXMLSettingFile As String
    Public gDBDetial As DBDetial
    Public gIsPOSSoftware As Boolean
    Public gIsAccess As Boolean
    Public gIO As ConnectMain


    Function Main() As Boolean

        ' If ConsumeSetting.xml exists, the settings are read in the POS layout; otherwise
        ' System.XML is used in the other layout.
        gXMLSettingFile = Application.StartupPath & "\ConsumeSetting.xml"
        If IO.File.Exists(gXMLSettingFile) = True Then
            gIsPOSSoftware = True
        Else
            gXMLSettingFile = Application.StartupPath & "\System.XML"
            gIsPOSSoftware = False
        End If

        ' This call must come before DBFactory.IsAccess is set, because the settings readers are
        ' what assign gIsAccess.
        gDBDetial = GetDBDetialBySetting()

        DBFactory.IsAccess = gIsAccess

        If gIsAccess Then
            DBFactory.connectionString = DBFactory.AccessPathFormat.SF(IO.Path.Combine(Application.StartupPath, gDBDetial.DBName & ".mdb"))
        Else
            ' CheckType is 1-based while DBLogMode is offset by one: CheckType 1 casts to 0 and
            ' CheckType 2 casts to 1.
            DBFactory.connectionString = DBFactory.GetLoginValidate(CType(gDBDetial.CheckType - 1, DBFactory.DBLogMode), gDBDetial.User, gDBDetial.Password, gDBDetial.ServerIP).SF(gDBDetial.DBName)
        End If

        Dim oFrmLogin As New FrmLogin
        ' ShowDialog blocks until the form closes, so the result below reflects the finished login
        ' attempt.
        oFrmLogin.ShowDialog()


        Return oFrmLogin.IsLogin()
    End Function

    Public Function GetDBDetialBySetting() As DBDetial

        Dim oDB As New DBDetial

        ' These defaults stay in place for any value the settings file lacks or leaves empty.
        oDB.CheckType = 1
        oDB.DBName = "CARD3500"
        oDB.ServerIP = "(local)"

        If gIsPOSSoftware Then
            GetDBDetialBySettingByPOS(oDB)
        Else
            GetDBDetialBySettingByCard3500(oDB)
        End If

        Return oDB
    End Function
    Public Sub GetDBDetialBySettingByCard3500(detial As DBDetial)

        Dim oXML As New XMLOpt

        If IO.File.Exists(gXMLSettingFile) = False Then
            Return
        End If

        oXML.LoadXMLOnFile(gXMLSettingFile)
        oXML.SelectDocumentElement("Values")
        oXML.SelectElement("Main")

        Dim sTmp As String

        ' Only the exact text "Access" selects Access. Any other value, including a missing one,
        ' selects SQL Server.
        Select Case oXML.GetValue("DBMode", "")
            Case "Access"
                gIsAccess = True
            Case "SQLServer"
                gIsAccess = False
            Case Else
                gIsAccess = False
        End Select

        With detial

            sTmp = oXML.GetValue("DBAddr", "")
            If String.IsNullOrEmpty(sTmp) = False Then
                .ServerIP = sTmp
            End If
            sTmp = oXML.GetValue("DatabaseName", "")
            If String.IsNullOrEmpty(sTmp) = False Then
                .DBName = sTmp
            End If
            sTmp = oXML.GetValue("LogMode", "")
            If String.IsNullOrEmpty(sTmp) = False Then
                .CheckType = sTmp.ToInt32()
                ' A LogMode of 0 is treated as 1, so CheckType stays valid for the DBLogMode cast
                ' in Main.
                If .CheckType = 0 Then .CheckType = 1
            End If
            ' In this file the key "DBName" holds the login user name, while "DatabaseName" holds
            ' the database name.
            sTmp = oXML.GetValue("DBName", "")
            If String.IsNullOrEmpty(sTmp) = False Then
                .User = sTmp
            End If
            sTmp = oXML.GetValue("DBPW", "")
            If String.IsNullOrEmpty(sTmp) = False Then
                .Password = sTmp
            End If

        End With
        oXML = Nothing

    End Sub
    Public Sub GetDBDetialBySettingByPOS(detial As DBDetial)
        Dim sValue As String
        Dim oXML As New XMLOpt

        ' The POS layout always uses SQL Server, even when the settings file is missing.
        gIsAccess = False

        If IO.File.Exists(gXMLSettingFile) = False Then
            Return
        End If

        oXML.LoadXMLOnFile(gXMLSettingFile)
        oXML.SelectDocumentElement("System")
        oXML.SelectElement("Parameter")

        sValue = oXML.GetValue("DBConn", "")
        oXML = Nothing

        If String.IsNullOrEmpty(sValue) = False Then
            ' DBConn must have at least five "|"-separated fields: server, database, login flag,
            ' encrypted user and encrypted password. Fewer fields throw IndexOutOfRange.
            Dim sValues() As String = sValue.Split("|"c)
            Dim sKey As String = "CHANGEME"

            Dim oDES As New DataTool.DES
            oDES.Key = sKey


            With detial
                .ServerIP = sValues(0)
                .DBName = sValues(1)
                ' Only a flag of 0 gives CheckType 1, and any other number gives 2.
                If sValues(2).ToInt32() = 0 Then
                    .CheckType = 1
                Else
                    .CheckType = 2
                End If
                .User = oDES.Decrypt(sValues(3))
                .Password = oDES.Decrypt(sValues(4))
            End With
        End If
    End Sub
#End Region

#Region " 提示 "
    Public Sub MsgBoxTip(sTxt As String)
        MsgBox(sTxt, MsgBoxStyle.Information, "提示")
    End Sub
    Public Sub MsgBoxErr(sErr As String)
        MsgBox(sErr, MsgBoxStyle.Critical, "错误")
    End Sub

#End Region

End Module
