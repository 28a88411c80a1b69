''' <summary>
''' Startup for the card program: Main picks a settings file by which one exists, which sets
''' gIsPOSSoftware, then GetDBDetialBySetting fills a DBDetial from that file and sets gIsAccess.
''' Main then turns both into DBFactory's connection string before showing the login dialog. These
''' shared globals must be set in that order, since each later step branches on the flag set before
''' it. The remaining helpers show message boxes and convert bytes to and from Base64 text through
''' DES_y with the module's constant key.
''' </summary>
Module ModMain

    Public gXMLSettingFile As String

    Public gDBDetial As DBDetial

    Public gIsPOSSoftware As Boolean
    Public gIsAccess As Boolean


    ''' <summary>
    ''' The started Task is discarded, so callers cannot wait on the work or observe its exceptions.
    ''' </summary>
    Public Sub NewTask(ByVal action As Action)
        Task.Factory.StartNew(action)
    End Sub

    Public Function Main() As Boolean

        gXMLSettingFile = Application.StartupPath & "\ConsumeSetting.xml"
        ' The presence of ConsumeSetting.xml alone decides POS mode; otherwise System.XML is used
        ' even if it does not exist, and then the defaults stand.
        If IO.File.Exists(gXMLSettingFile) Then
            gIsPOSSoftware = True
        Else
            gXMLSettingFile = Application.StartupPath & "\System.XML"
            gIsPOSSoftware = False
        End If

        gDBDetial = GetDBDetialBySetting()

        ' gIsAccess is only meaningful here because GetDBDetialBySetting, called just above, has
        ' set it.
        DBFactory.IsAccess = gIsAccess
        If gIsAccess Then
            DBFactory.connectionString = DBFactory.AccessPathFormat.SF(IO.Path.Combine(Application.StartupPath, gDBDetial.DBName & ".mdb"))
        Else
            ' CheckType counts from 1 while DBLogMode is offset by one, so CheckType 1 maps to
            ' enum value 0; SF then fills the database name into the returned format.
            DBFactory.connectionString = DBFactory.GetLoginValidate(CType(gDBDetial.CheckType - 1, DBFactory.DBLogMode), gDBDetial.User, gDBDetial.Password, gDBDetial.ServerIP).SF(gDBDetial.DBName)
        End If

        Dim form As FrmLogin = New FrmLogin
        form.ShowDialog()
        ' Main's result is simply whether the login dialog reported success.
        Return form.IsLogin
    End Function

    Public Function GetDBDetialBySetting() As DBDetial
        ' These defaults survive any value the settings file leaves empty, and the whole object
        ' survives unchanged when the file is missing.
        Dim detial As New DBDetial With {.CheckType = 1, .DBName = "CARD3500", .ServerIP = "(local)"}
        If gIsPOSSoftware Then
            GetDBDetialBySettingByPOS(detial)
        Else
            GetDBDetialBySettingByCard3500(detial)
        End If

        Return detial
    End Function

    Public Sub GetDBDetialBySettingByCard3500(ByVal detial As DBDetial)
        Dim sVal As String
        Dim xmlOpt As New XMLOpt
        If IO.File.Exists(gXMLSettingFile) Then
            xmlOpt.LoadXMLOnFile(gXMLSettingFile)
            xmlOpt.SelectDocumentElement("Values")
            xmlOpt.SelectElement("Main")

            ' Any DBMode other than "Access", including an empty or missing one, selects SQL
            ' Server.
            sVal = xmlOpt.GetValue("DBMode", "")
            Select Case sVal
                Case "Access"
                    gIsAccess = True
                Case "SQLServer"
                    gIsAccess = False
                Case Else
                    gIsAccess = False
            End Select

            With detial
                sVal = xmlOpt.GetValue("DBAddr", "")
                If Not String.IsNullOrEmpty(sVal) Then .ServerIP = sVal

                sVal = xmlOpt.GetValue("DatabaseName", "")
                If Not String.IsNullOrEmpty(sVal) Then .DBName = sVal

                sVal = xmlOpt.GetValue("LogMode", "")
                If Not String.IsNullOrEmpty(sVal) Then
                    ' A LogMode that converts to 0 falls back to 1, so "0" gives CheckType 1.
                    .CheckType = sVal.ToInt32
                    If .CheckType = 0 Then .CheckType = 1
                End If

                sVal = xmlOpt.GetValue("DBName", "")
                If Not String.IsNullOrEmpty(sVal) Then .User = sVal

                sVal = xmlOpt.GetValue("DBPW", "")
                If Not String.IsNullOrEmpty(sVal) Then .Password = sVal
            End With
            xmlOpt = Nothing
        End If
    End Sub


    Public Sub GetDBDetialBySettingByPOS(ByVal detial As DBDetial)
        Dim sVal As String
        Dim xmlOpt As New XMLOpt
        ' POS mode never uses Access, even when its settings file is missing.
        gIsAccess = False
        If IO.File.Exists(gXMLSettingFile) Then
            xmlOpt.LoadXMLOnFile(gXMLSettingFile)
            xmlOpt.SelectDocumentElement("System")
            xmlOpt.SelectElement("Parameter")

            sVal = xmlOpt.GetValue("DBConn", "")
            xmlOpt = Nothing
            If Not String.IsNullOrEmpty(sVal) Then
                ' DBConn is read as pipe-separated server, database, login flag, user and
                ' password, the last two passed through Decrypt; the code expects at least five
                ' parts.
                Dim parts() As String = sVal.Split("|"c)
                Dim encryptObject = New DES
                encryptObject.Key = "13711304"
                With detial
                    .ServerIP = parts(0)
                    .DBName = parts(1)
                    ' A flag of 0 gives CheckType 1, and any other number gives 2.
                    If parts(2).ToInt32 = 0 Then .CheckType = 1 Else .CheckType = 2
                    .User = encryptObject.Decrypt(parts(3))
                    .Password = encryptObject.Decrypt(parts(4))
                End With
            End If

        End If
    End Sub

    Public Sub MsgBoxTip(sTxt As String)
        MsgBox(sTxt, vbInformation, "提示")
    End Sub

    Public Sub MsgBoxErr(sErr As String)
        MsgBox(sErr, MsgBoxStyle.Critical, "错误")
    End Sub

#Region "加密密钥"
    Public Const BASE64Key As String = ">lol<!||"

    Public Function DecodeByte(ByVal sBase64 As String) As Byte()
        '初始化解密类
        Dim DESObj As New DES_y
        Dim sKey As Byte() = System.Text.Encoding.ASCII.GetBytes(BASE64Key)

        DESObj.InitializeKey(sKey, 0)

        '解密
        sKey = Convert.FromBase64String(sBase64)
        ' The length passed is the whole decoded array, UBound plus one.
        DESObj.DecryptAnyLength(sKey, UBound(sKey) + 1, 0)
        sKey = DESObj.GetPlaintextAnyLength

        Return sKey
    End Function

    Public Function EncodeByte(ByVal sData As String) As String
        ' ASCII encoding turns any non-ASCII character into '?' before encryption.
        Return EncodeByte(System.Text.Encoding.ASCII.GetBytes(sData))
    End Function

    Public Function EncodeByte(ByVal bData As Byte()) As String
        Dim DESObj As New DES_y
        Dim sKey As Byte() = System.Text.Encoding.ASCII.GetBytes(BASE64Key)
        Dim sData As Byte() = bData

        DESObj.InitializeKey(sKey, 0)

        '加密
        DESObj.EncryptAnyLength(sData, UBound(sData) + 1, 0)

        sKey = DESObj.GetCiphertextAnyLength

        Return Convert.ToBase64String(sKey)
    End Function
#End Region

End Module
