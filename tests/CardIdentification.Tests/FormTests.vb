Imports System.IO
Imports System.Data.SqlClient

' The forms share ModMain's and DBFactory's settings and the working directory's COMn links: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FormTests

    ''' <summary>
    ''' Polls cond while pumping the WinForms message loop, sleeping 20 ms between checks until the
    ''' deadline passes. A final check after the loop means a condition that became true during the
    ''' last sleep still counts. For example, seconds = 30 gives about 1500 checks.
    ''' </summary>
    Friend Shared Function Pump(cond As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            If cond() Then Return True
            Threading.Thread.Sleep(20)
        Loop While DateTime.Now < until
        Return cond()
    End Function

    ''' <summary>Points 007 at the stand-in as ModMain.Main does.</summary>
    Friend Shared Sub UseDatabase(s As SqlStandIn)
        ' These three shared values are read by the forms, so they must be set before any form is
        ' created. They persist from test to test, which is one reason the assembly runs one test
        ' at a time.
        ModMain.gIsPOSSoftware = False
        DBFactory.IsAccess = False
        DBFactory.connectionString = s.ConnectionString()
    End Sub

    ''' <summary>FrmLogin and FrmMain read SoftData.bin beside the program, which is the test host here.</summary>
    Shared Sub New()
        ' The copy runs only when the file is absent beside Application.StartupPath. An
        ' IOException from the copy is ignored, so the type initializer cannot fail on it and a
        ' file that is already there is kept.
        Dim soft As String = Path.Combine(Application.StartupPath, "SoftData.bin")
        Try
            If Not File.Exists(soft) Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SoftData.bin"), soft)
        Catch ex As IOException
        End Try
    End Sub

    Private Shared Function SystemInfo() As Dictionary(Of String, String)
        ' Reads every SystemInfo row through BLL into a key-to-value map. ToDictionary would throw
        ' if a SystemKey appeared twice.
        Using bll As New BLL
            Return bll.GetDetial().ToDictionary(Function(x) x.SystemKey, Function(x) x.SystemValue)
        End Using
    End Function

    ''' <summary>
    ''' Turns a stored ICSection value back into a SectionDetial, so the tests compare its fields
    ''' rather than its encoded text.
    ''' </summary>
    Private Shared Function Section(sValue As String) As SectionDetial
        Dim d As New SectionDetial
        d.Decode(sValue)
        Return d
    End Function

    <Fact>
    Public Sub LoginTakesTheAdministratorPassword()
        Using s = SqlStandIn.Start()
            UseDatabase(s)
            Using f As New FrmLogin
                f.Show()
                ' Waits up to 30 s for the form to fill in admin and enable the login button.
                ' LblTip's text becomes the failure message if that never happens.
                Assert.True(Pump(Function() f.TxtUser.Text = "admin" AndAlso f.ButLogin.Enabled, 30), f.LblTip.Text)
                f.TxtPassword.Text = "1234"
                f.ButLogin.PerformClick()
                Assert.True(f.IsLogin())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MainFormWritesTheSectionTableIntoSystemInfo()
        Using s = SqlStandIn.Start()
            UseDatabase(s)
            ' Close disposes a form that was shown modelessly, so no Using is needed. The section
            ' rows are read only after the form has closed.
            Dim f As New FrmMain
            f.Show()
            f.Close()
            Dim info = SystemInfo()
            Assert.Equal("1", info("ICEditSave"))
            ' The SectionNum of ICSection0 through ICSection15 must equal 0 through 15. This
            ' proves all 16 keys exist and each holds its own sector.
            Assert.Equal(Enumerable.Range(0, 16).Select(Function(i) i), Enumerable.Range(0, 16).Select(Function(i) Section(info("ICSection" & i)).SectionNum))
            Dim check As SectionDetial = Section(info("ICSection4"))
            ' Sector 4's row is compared as three strings: its password, its Use flag and its
            ' SectionType.
            Assert.Equal({"131F0453FC11", "True", "16"}, {check.SectionPassword, check.Use.ToString, check.SectionType.ToString})
        End Using
    End Sub

    <Fact>
    Public Sub MainFormMendsBrokenAndMissingSectionRows()
        Using s = SqlStandIn.Start()
            UseDatabase(s)
            Using bll As New BLL
                ' Sector 4 is preloaded with a value that cannot be decoded, and ICSection3 is not
                ' inserted at all. FrmMain must repair the first and add the second.
                bll.InsertSystemInfo("ICEditSave", "1")
                bll.InsertSystemInfo("ICSection4", "broken")
            End Using
            Dim f As New FrmMain
            f.Show()
            f.Close()
            Dim info = SystemInfo()
            Assert.Equal(16, Section(info("ICSection4")).SectionType)
            Assert.Equal(3, Section(info("ICSection3")).SectionNum)
        End Using
    End Sub

    <Theory>
    <InlineData("FC989M")>
    <InlineData("Water")>
    <InlineData("POS")>
    Public Sub MainFormFindsTheControllerAndTogglesCardControl(sFamily As String)
        ' For example, "FC989M" gives "CIFC989M" padded with "0" to 16 characters,
        ' "CIFC989M00000000". "Water" gives "CIWater" followed by nine zeros. The form must show
        ' this serial in txtSN.
        Dim sSN As String = ("CI" & sFamily).PadRight(16, "0"c)
        Using s = SqlStandIn.Start(), p = SerialPty.Start(),
              d = DeviceStandIn.Start($"--family {sFamily} --sn {sSN} --serial {p.DevicePath}")
            UseDatabase(s)
            Dim f As New FrmMain
            f.Show()
            Try
                ' The label must first read card control off, and then read on after butSet is
                ' clicked.
                Assert.True(Pump(Function() f.lblWorkStatus.Text = "未控卡", 30), f.LblTip.Text)
                Assert.Equal(sSN, f.txtSN.Text)
                f.butSet.PerformClick()
                ' The wait also requires butSet to be enabled again, so the whole toggle has
                ' finished before the form is closed.
                Assert.True(Pump(Function() f.lblWorkStatus.Text = "已控卡" AndAlso f.butSet.Enabled, 10), f.LblTip.Text)
            Finally
                ' Close runs even when an assertion fails, so the first form is gone before the
                ' second one searches.
                f.Close()
            End Try
            ' The controller kept it: a new search reads card control on.
            f = New FrmMain
            f.Show()
            Try
                Assert.True(Pump(Function() f.lblWorkStatus.Text = "已控卡", 30), f.LblTip.Text)
            Finally
                f.Close()
            End Try
        End Using
    End Sub

End Class
