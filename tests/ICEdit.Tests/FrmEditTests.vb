Imports System.Data.SqlClient
Imports System.Reflection
Imports ICEdit

' The forms' jobs drive WinForms message loops on the test thread: one test at a time in this assembly.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>009's jobs through its own forms, on a fresh SQL Server stand-in each test.</summary>
Public Class FrmEditTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own database here. Dispose
    ''' disposes it.
    ''' </summary>
    Private ReadOnly mDB As SqlStandIn

    Public Sub New()
        ' FrmLogin and FrmEdit read SoftData.bin beside the program, which is the test host here.
        Dim soft = IO.Path.Combine(Application.StartupPath, "SoftData.bin")
        ' SoftData.bin is copied only when it is absent. The shared DBFactory settings below are
        ' set before any form is created.
        If Not IO.File.Exists(soft) Then IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SoftData.bin"), soft)
        mDB = SqlStandIn.Start()
        DBFactory.IsAccess = False
        DBFactory.connectionString = mDB.ConnectionString()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mDB.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row through ExecuteScalar on a new connection.
    ''' </summary>
    Private Function Sql(text As String) As Object
        Using c As New SqlConnection(mDB.ConnectionString()), cmd As New SqlCommand(text, c)
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Runs act and pumps the message loop until done() holds, answering each message box (and calling
    ''' onTick on every tick, for dialogs); returns the message boxes' texts.</summary>
    Private Shared Function Pump(act As Action, done As Func(Of Boolean), Optional onTick As Action = Nothing) As List(Of String)
        ' Every box is answered Yes. done ignores the collected texts, and 60 is the limit passed
        ' on to MessageBoxes.Answer.
        Return MessageBoxes.Answer(act, DialogResult.Yes, Function(texts) done(), 60, onTick)
    End Function

    ''' <summary>Edits a key-table cell as a user does: the cell's editor opens, takes the value and Enter ends it.</summary>
    Private Shared Function Edit(f As FrmEdit, row As Integer, col As Integer, value As Object) As List(Of String)
        ' The key-table tab is selected first. BeginEdit opens the cell's editor as sgSection's
        ' first child control, where a combo takes value as an index and any other editor takes it
        ' as text. OnKeyDown is protected, so Enter is sent through reflection, and pumping ends
        ' once the editor is gone.
        f.stcPanel.SelectedTabIndex = 0
        Return Pump(Sub()
                        Dim cell = f.sgSection.PrimaryGrid.Rows(row).Cells(col)
                        cell.BeginEdit(True)
                        Dim ed = f.sgSection.Controls(0)
                        If TypeOf ed Is ComboBox Then CType(ed, ComboBox).SelectedIndex = CInt(value) Else ed.Text = CStr(value)
                        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ed, {New KeyEventArgs(Keys.Enter)})
                    End Sub, Function() f.sgSection.Controls.Count = 0)
    End Function

    ''' <summary>Shows FrmEdit (its Load reads the key table), answering any message box it raises.</summary>
    Private Shared Function Open() As FrmEdit
        Dim f As New FrmEdit
        ' Show runs inside Pump, so a message box raised by Load is answered instead of blocking
        ' the test.
        Pump(Sub() f.Show(), Function() True)
        Return f
    End Function

    Private Shared Function Save(f As FrmEdit) As List(Of String)
        f.stcPanel.SelectedTabIndex = 0
        Return Pump(Sub() f.butSave.PerformClick(), Function() True)
    End Function

    Private Shared Function Section(f As FrmEdit, row As Integer) As SectionDetial
        ' A row's Tag holds its SectionDetial, which keeps the full password while the cell shows
        ' a masked one. For example, "AABBCCDDEEFF" is shown as "A**********F".
        Return CType(f.sgSection.PrimaryGrid.Rows(row).Tag, SectionDetial)
    End Function

    ''' <summary>Starts encrypting or decrypting on its tab and waits for the card's result, then stops the loop.</summary>
    Private Shared Function RunCard(f As FrmEdit, b As Button) As String
        Dim result = ""
        f.stcPanel.SelectedTabIndex = 1
        ' The status is captured on every check. The run ends when the status ends with the
        ' success text or the failure text.
        Pump(Sub() b.PerformClick(), Function()
                                         result = f.lblStatus.Text
                                         Return result.EndsWith("成功") OrElse result.EndsWith("失败")
                                     End Function)
        ' A reader request already sent when the loop stops still answers: give it half a second, as a user would.
        Dim until = DateTime.Now.AddMilliseconds(500)
        ' After butStop is clicked, the wait ends only once ButEncode is visible again and the 500
        ' ms have passed.
        Pump(Sub() f.butStop.PerformClick(), Function() f.ButEncode.Visible AndAlso DateTime.Now > until)
        Return result
    End Function

    Private Function NewCardReader() As String
        ' The stand-in reader is the last port listed, as FC502MS's search needs (it closes each port before the next).
        Dim file = IO.Path.Combine(Environment.CurrentDirectory, "COM99")
        ' After encryption, CardKeys reads the card's blocks back from this same file.
        IO.File.WriteAllText(file, "CVAPIV01")
        Return file
    End Function

    ''' <summary>Key A of each sector trailer of the stand-in reader's card.</summary>
    Private Shared Function CardKeys(file As String) As String()
        Dim b = IO.File.ReadAllBytes(file)
        ' Sector s's trailer is 16-byte block s*4+3, and 6 bytes are read at offset 12 plus that
        ' block's start. For example, sector 0 gives bytes 60 to 65 and sector 1 gives bytes 124
        ' to 129, each turned into 12 hex digits.
        Return Enumerable.Range(0, 16).Select(Function(s) BitConverter.ToString(b, 12 + (s * 4 + 3) * 16, 6).Replace("-", "")).ToArray()
    End Function

    <Fact>
    Public Sub MainLoadsTheSettingsAndLogsInWithTheAdministratorPassword()
        Dim file = IO.Path.Combine(Application.StartupPath, "System.XML")
        ' System.XML beside StartupPath uses the Values/Main layout, pointing at mDB with LogMode
        ' 2.
        IO.File.WriteAllText(file, "<Values><Main><DBMode>SQLServer</DBMode><DBAddr>" & mDB.Server & "</DBAddr><DatabaseName>Card3500</DatabaseName>" &
                                   "<LogMode>2</LogMode><DBName>" & mDB.User & "</DBName><DBPW>" & mDB.Password & "</DBPW></Main></Values>")
        Try
            ' The connection string is cleared, so Main must build it from the file. That is why
            ' it later contains Card3500.
            DBFactory.connectionString = Nothing
            ' Passwords are tried in order: 9999 first, which must raise the one error box, then
            ' 1234.
            Dim tries As New Queue(Of String)({"9999", "1234"})
            Dim ok As Boolean, user = ""
            Dim texts = Pump(Sub() ok = ModMain.Main(), Function() True,
                             Sub()
                                 Dim login = Application.OpenForms.OfType(Of FrmLogin)().FirstOrDefault()
                                 ' A password is typed only when the login button is enabled,
                                 ' tries remain and no message box form is open. The click is
                                 ' posted with BeginInvoke, so it runs from the message loop and
                                 ' not inside this tick.
                                 If login IsNot Nothing AndAlso login.ButLogin.Enabled AndAlso tries.Count > 0 AndAlso Not Application.OpenForms.Cast(Of Form)().Any(Function(x) x.GetType().Name = "MessageBoxForm") Then
                                     user = login.TxtUser.Text
                                     login.TxtPassword.Text = tries.Dequeue()
                                     login.BeginInvoke(Sub() login.ButLogin.PerformClick())
                                 End If
                             End Sub)
            Assert.True(ok)
            Assert.Equal("admin", user)
            Assert.Equal({"管理员密码输入错误！"}, texts)
            Assert.Equal(mDB.Server, ModMain.gDBDetial.ServerIP)
            Assert.Equal(2, ModMain.gDBDetial.CheckType)
            Assert.Contains("Card3500", DBFactory.connectionString)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub KeyTableLoadsFromSoftDataAndDatabaseAndAnEditIsShownAgainAfterARestart()
        Using f = Open()
            Assert.Equal(16, f.sgSection.PrimaryGrid.Rows.Count)
            Assert.Equal("系统检验", f.sgSection.PrimaryGrid.Rows(4).Cells(3).Value)
            Assert.Equal("1**********1", f.sgSection.PrimaryGrid.Rows(4).Cells(1).Value)
            ' 16 rows fill the grid. 18 SystemInfo keys start with IC.
            Assert.Equal(18, CInt(Sql("Select count(*) From SystemInfo Where SystemKey Like 'IC%'")))
            Assert.Empty(Edit(f, 2, 1, "AABBCCDDEEFF"))
            ' Neither a valid 12-character password nor purpose index 3 raises a box. After the
            ' restart, index 3 shows as the attendance-system purpose.
            Assert.Empty(Edit(f, 2, 3, 3))
            Assert.Equal({"保存成功！"}, Save(f))
            Pump(Sub() f.Close(), Function() True)
        End Using
        ' A new FrmEdit rereads the table, so these values come from what Save wrote.
        Using f = Open()
            Assert.Equal("A**********F", f.sgSection.PrimaryGrid.Rows(2).Cells(1).Value)
            Assert.Equal("考勤系统", f.sgSection.PrimaryGrid.Rows(2).Cells(3).Value)
            Assert.Equal("AABBCCDDEEFF", Section(f, 2).SectionPassword)
            Pump(Sub() f.Close(), Function() True)
        End Using
    End Sub

    <Fact>
    Public Sub TheKeyTableKeepsItsRules()
        Using f = Open()
            Dim saved = Sql("Select SystemValue From SystemInfo Where SystemKey = 'ICSection2'")
            ' A three-character password is refused with the 12-character rule, and the row keeps
            ' its old password.
            Assert.Equal({"扇区密码必须为12位！"}, Edit(f, 3, 1, "ABC"))
            Assert.Equal("131F0353FC11", Section(f, 3).SectionPassword)
            ' Index 7 repeats sector 7's purpose, so Save refuses. Clearing rows 2 and 12 to index
            ' 0 then leaves a required purpose missing, and ICSection2 remains unchanged after
            ' both refusals.
            Edit(f, 2, 3, 7)
            Assert.Equal({"密码表中的扇区7的用途和其他扇区重复，请修正！"}, Save(f))
            Edit(f, 2, 3, 0)
            Edit(f, 12, 3, 0)
            Assert.Equal({"密码表中缺少必选扇区‘水控系统’，请修正！"}, Save(f))
            Assert.Equal(saved, Sql("Select SystemValue From SystemInfo Where SystemKey = 'ICSection2'"))
            Pump(Sub() f.Close(), Function() True)
        End Using
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptACardThroughTheFC502MSReader()
        Dim card = NewCardReader()
        Try
            Using f = Open()
                Assert.Equal("加密成功", RunCard(f, f.ButEncode))
                Assert.Equal("FC502MS", f.lblReaderType.Text)
                ' Used sectors must hold the table's password and all others NULLCardPassword.
                ' Decryption resets every sector to NULLCardPassword.
                Dim keys = Enumerable.Range(0, 16).Select(Function(s) If(Section(f, s).Use, Section(f, s).SectionPassword, FrmEdit.NULLCardPassword))
                Assert.Equal(keys, CardKeys(card))
                Assert.Equal("解密成功", RunCard(f, f.butDecode))
                Assert.All(CardKeys(card), Sub(k) Assert.Equal(FrmEdit.NULLCardPassword, k))
                Pump(Sub() f.Close(), Function() True)
            End Using
        Finally
            IO.File.Delete(card)
        End Try
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptACardThroughTheFC502MReader()
        ' The device is started as family FC532M on the pty, and the form reports the reader as
        ' FC502M.
        Using p = SerialPty.Start(), d = DeviceStandIn.Start("--family FC532M --serial " & p.DevicePath)
            Using f = Open()
                Assert.Equal("加密成功", RunCard(f, f.ButEncode))
                Assert.Equal("FC502M", f.lblReaderType.Text)
                ' The card's keys are the table's now: a blank card's key no longer opens it.
                Assert.Equal("加密失败", RunCard(f, f.ButEncode))
                Assert.Equal("解密成功", RunCard(f, f.butDecode))
                ' After decryption the card opens with a blank key again, so encryption succeeds
                ' once more.
                Assert.Equal("加密成功", RunCard(f, f.ButEncode))
                Pump(Sub() f.Close(), Function() True)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DecryptingACardTheTableNoLongerOpensNeedsTheRightSecondaryPassword()
        Dim card = NewCardReader()
        Try
            Using f = Open()
                ' The card is encrypted with sector 1 key 1234FFFFFFFF, then the table goes back
                ' to 131F0153FC11. Decryption with secret 9999 fails and leaves that key on the
                ' card, while 1234 succeeds and resets every sector.
                Edit(f, 1, 1, "1234FFFFFFFF")
                Assert.Equal("加密成功", RunCard(f, f.ButEncode))
                Edit(f, 1, 1, "131F0153FC11")
                f.txtSecretkey.Text = "9999"
                Assert.Equal("解密失败", RunCard(f, f.butDecode))
                Assert.Equal("1234FFFFFFFF", CardKeys(card)(1))
                f.txtSecretkey.Text = "1234"
                Assert.Equal("解密成功", RunCard(f, f.butDecode))
                Assert.All(CardKeys(card), Sub(k) Assert.Equal(FrmEdit.NULLCardPassword, k))
                Pump(Sub() f.Close(), Function() True)
            End Using
        Finally
            IO.File.Delete(card)
        End Try
    End Sub

End Class
