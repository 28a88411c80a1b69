' Detects a card controller on any serial port, shows its serial number and card-control state,
' and lets the user switch card control on or off. On load it reads a decrypted XML table of 16
' card sections, overlays values stored in the database, and picks the used section of type 16 for
' later writes. A background loop then polls the port list every 300 ms and drives one
' SerialPortStatus per port through numbered WorkStatus steps. Each step is a ConnectMain command
' whose completion callback starts the next command. The button sends a write to the controller
' last confirmed online, held in mSearchCOM.
Imports ClownFish
Imports System.Windows.Forms
Imports System.IO.Ports
Imports CardIdentification.Connect
Imports System.IO
Public Class FrmMain

    ''' <summary>
    ''' Used as each section's password when the XML gives no value for that section.
    ''' </summary>
    Public Const NULLCardPassword As String = "FFFFFFFFFFFF"

    Private mSectionList As List(Of SectionDetial)
    ''' <summary>
    ''' Sent as the serial number before the real one has been read.
    ''' </summary>
    Private Const NullSN As String = "0000000000000000"
    ''' <summary>
    ''' Password sent with ReadSN for non-POS types; POS uses the 16-character value below instead.
    ''' </summary>
    Private Const NullConnPassword As String = "FFFFFFFF"
    Private Const NullConnPassword_POS As String = "FFFFFFFFFFFFFFFF"

    ''' <summary>
    ''' Defaults only; LoadSectionData overwrites this and SectionNum with the first used section
    ''' whose type is 16, and butSet_Click sends them.
    ''' </summary>
    Private SectionPassword As String = "131F0453FC11"
    Private Const SectionData As String = "88992B20C80D825D"
    Private SectionNum As Integer = 4
    Private mIO As ConnectMain
    ''' <summary>
    ''' Set on closing; CheckWorkLoop checks it once per pass and then leaves.
    ''' </summary>
    Private mStop As Boolean
    ''' <summary>
    ''' Controller that answered GetICCheckPassword, the only one the button acts on; ClearTxt and
    ''' an unsupported controller reset it to Nothing.
    ''' </summary>
    Private mSearchCOM As SerialPortStatus

    ''' <summary>
    ''' Keyed by port name such as "COM3". Written by the polling thread and read back by the
    ''' command callbacks.
    ''' </summary>
    Private mSerialPortStatus As Dictionary(Of String, SerialPortStatus)

#Region "Main"

    ''' <summary>
    ''' Releases the connection and then waits 1000 ms, longer than the 300 ms loop pause, so the
    ''' polling task sees mStop before the form is gone.
    ''' </summary>
    Private Sub FrmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        mIO.Release()
        mIO = Nothing
        mStop = True
        Threading.Thread.Sleep(1000)
    End Sub

    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        mIO = New ConnectMain
        mStop = False

        ClearTxt()

        mSerialPortStatus = New Dictionary(Of String, SerialPortStatus)(10)

        ShowTip("请使用RS485连接控制器！", Color.Red)

        ' The polling task starts only if a usable section table was loaded; otherwise
        ' LoadSectionData has already closed the form.
        If LoadSectionData() = False Then Return

        Me.NewTask(Sub() Me.CheckWorkLoop())
    End Sub

#End Region

#Region " ICSection "

    ''' <summary>
    ''' Builds the 16-entry section list and selects the check section. Returns False, after closing
    ''' the form, when the file is missing, decrypts to nothing, is not valid XML or has no used
    ''' section of type 16.
    ''' </summary>
    Private Function LoadSectionData() As Boolean

        Dim oFile As String = Path.Combine(Application.StartupPath, "SoftData.bin")
        If File.Exists(oFile) = False Then
            MsgBox("系统加密文件已丢失！", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "错误")
            Me.Close()
            Return False
        End If

        Dim dt As New DES_y
        Dim xml As String = dt.GetDecryptFile(oFile, "")
        If String.IsNullOrEmpty(xml) Then
            Me.Close()
            Return False
        End If

        Dim ox As New XMLOpt
        If ox.LoadXMLOnString(xml) = False Then
            Me.Close()
            Return False
        End If

        mSectionList = New List(Of SectionDetial)(16)
        Dim sKey As String
        Dim sVal As String
        Dim oItem As SectionDetial

        With ox
            .SelectDocumentElement("Values")
            .SelectElement("CardPassword")

            ' Keys run Password00 to Password15. Each entry starts unused, with type 0 and the
            ' default password, and only a non-empty value overrides it.
            For i As Integer = 0 To 15
                sKey = String.Format("Password{0:00}", i)
                sVal = .GetValue(sKey, "")

                oItem = New SectionDetial
                oItem.SectionNum = i
                oItem.SectionPassword = NULLCardPassword
                oItem.Use = False
                oItem.SectionType = 0

                If String.IsNullOrEmpty(sVal) = False Then
                    ' The value is expected as "password|use|type" with at least three fields; use
                    ' counts as on only when it is exactly "1".
                    Dim ss() As String = sVal.Split("|")
                    Dim sPassword As String = ss(0)
                    ' A non-hex or too-short password is replaced by a per-section pattern, e.g.
                    ' section 3 gets "131F0353FC11".
                    If (sPassword.IsHex = False) Or (sPassword.Length < 12) Then
                        sPassword = String.Format("131F{0:00}53FC11", i)
                    End If
                    oItem.SectionPassword = sPassword
                    oItem.Use = (ss(1) = "1")
                    oItem.SectionType = ss(2).ToInt32
                End If

                mSectionList.Add(oItem)
            Next

        End With

        ' Runs after the file pass, so database values take precedence over the XML before the
        ' check section is chosen.
        LoadICSectionDataFromDB()

        ' Find returns the lowest-numbered match, since the list is ordered by section number.
        oItem = mSectionList.Find(Function(x) (x.SectionType = 16) And (x.Use = True))
        If oItem Is Nothing = False Then
            SectionNum = oItem.SectionNum
            SectionPassword = oItem.SectionPassword
        Else
            MsgBoxErr("未检测到IC卡密码表中的‘系统检验’扇区！")
            Me.Close()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Syncs the 16 sections with SystemInfo rows named ICSection0 to ICSection15, using ICEditSave
    ''' as a marker. Without the marker, every section from the file is written, followed by the
    ''' marker. With it, a missing row is inserted from the file value, and an existing row is
    ''' decoded into the section.
    ''' </summary>
    Private Sub LoadICSectionDataFromDB()
        Dim bll As New CardIdentification.BLL
        Dim ss As List(Of SystemInfo) = bll.GetDetial()
        Dim s As SystemInfo = ss.Find(Function(x) x.SystemKey = "ICEditSave")

        If s Is Nothing Then
            Dim sKey As String
            Dim sVal As String
            Dim oItem As SectionDetial
            For i As Integer = 0 To 15
                oItem = mSectionList.Item(i)
                sVal = oItem.ToEncode()
                sKey = String.Format("ICSection{0}", i)
                bll.InsertSystemInfo(sKey, sVal)

                s = New SystemInfo()
                s.SystemKey = sKey
                s.SystemValue = sVal
                ss.Add(s)
            Next
            bll.InsertSystemInfo("ICEditSave", "1")

            s = New SystemInfo()
            s.SystemKey = "ICEditSave"
            s.SystemValue = "1"
            ss.Add(s)
        Else
            Dim sKey As String
            Dim oItem As SectionDetial
            ' Relies on mSectionList holding exactly 16 entries in section order, as
            ' LoadSectionData builds it.
            For i As Integer = 0 To 15
                sKey = String.Format("ICSection{0}", i)
                oItem = mSectionList.Item(i)
                s = ss.Find(Function(x) x.SystemKey = sKey)
                If s Is Nothing Then
                    Dim sVal As String = oItem.ToEncode()
                    bll.InsertSystemInfo(String.Format("ICSection{0}", i), sVal)

                    s = New SystemInfo()
                    s.SystemKey = String.Format("ICSection{0}", i)
                    s.SystemValue = sVal
                    ss.Add(s)
                Else
                    Try
                        ' A stored value that fails to decode is overwritten with the section's
                        ' current encoding, which keeps the file values from before the failed
                        ' Decode call.
                        oItem.Decode(s.SystemValue)
                    Catch ex As Exception
                        bll.UpdateSystemInfo(s.SystemKey, oItem.ToEncode)
                    End Try
                End If

            Next
        End If
        bll.Dispose()
    End Sub

#End Region

#Region "SelectConComm"

    ''' <summary>
    ''' Marshals itself onto the UI thread when called from a worker or callback. Hides the button
    ''' and drops mSearchCOM, so the button cannot act on a controller that is no longer confirmed.
    ''' </summary>
    Private Sub ClearTxt()
        If txtSN.InvokeRequired Then
            Me.BeginInvoke(Sub() ClearTxt())
            Return
        End If
        txtSN.Text = String.Empty
        lblWorkStatus.Text = String.Empty
        Me.butSet.Visible = False
        mSearchCOM = Nothing
    End Sub

    Private Sub ShowTip(ByVal sTxt As String)
        ShowTip(sTxt, Color.Blue)
    End Sub

    ''' <summary>
    ''' Uses BeginInvoke, so a call from a worker thread returns before the label changes.
    ''' </summary>
    Private Sub ShowTip(ByVal sTxt As String, ByVal c As Color)
        If LblTip.InvokeRequired Then
            Me.BeginInvoke(Sub() Me.ShowTip(sTxt, c))
            Return
        End If
        LblTip.Text = sTxt
        LblTip.ForeColor = c
    End Sub

    Public Sub NewTask(ByVal action As Action)
        Task.Factory.StartNew(action)
    End Sub

#Region "CheckWorkLoop"


    ''' <summary>
    ''' Steps: 0 means idle, so a serial-number search starts. 1 means searching. 3 means
    ''' card-control support is being checked. 4 means known, so an online check starts. 5 means
    ''' that check is running. Ports in states 1, 3 and 5 are skipped until a callback moves them
    ''' on.
    ''' </summary>
    Public Sub CheckWorkLoop()
        Dim sCOMNew As String
        Dim ss() As String
        Dim oComInfo As SerialPortStatus
        Do
            If mStop Then Exit Do

            ' Sorting makes ports be probed in name order on every pass.
            DataTool.DataCheck.GetCOMList(ss, "")
            If ss.Length > 0 Then
                Array.Sort(ss)

                For Each sCOMNew In ss

                    If mSerialPortStatus.ContainsKey(sCOMNew) Then
                        oComInfo = mSerialPortStatus.Item(sCOMNew)
                    Else
                        ' A newly seen port gets a status at step 0 and is probed in the same
                        ' pass.
                        oComInfo = New SerialPortStatus(sCOMNew)
                        mSerialPortStatus.Add(sCOMNew, oComInfo)
                    End If

                    If oComInfo.WorkStatus = 0 Then
                        SearchSN(oComInfo)
                    End If

                    If oComInfo.WorkStatus = 4 Then
                        CheckOnline(oComInfo)
                    End If

                Next
            Else
                ShowTip("未检测到串口！", Color.Red)
            End If

            Threading.Thread.Sleep(300)
        Loop
    End Sub

    ''' <summary>
    ''' Per-port state shared between the loop and the command callbacks: device type being tried,
    ''' serial number and password read back, card-control flag and step number.
    ''' </summary>
    Public Class SerialPortStatus
        Public COM As String
        Public EquptType As CardIdentification.Connect.ConnectInfo.e_EquptType
        Public SearchSN As String
        Public ConnectPassword As String
        Public IsICChecked As Boolean
        Public WorkStatus As Integer
        Public Sub New(ByVal sCOM As String)
            Me.COM = sCOM
            Me.EquptType = CardIdentification.Connect.ConnectInfo.e_EquptType.POS
            Me.WorkStatus = 0
        End Sub

        ''' <summary>
        ''' Rotates the type to try: POS to FC989M, FC989M to Water, Water to POS. A new status
        ''' starts at POS, so its first search tries FC989M. Any other type is left as is.
        ''' </summary>
        Public Function GetNextType() As CardIdentification.Connect.ConnectInfo.e_EquptType
            Select Case Me.EquptType
                Case CardIdentification.Connect.ConnectInfo.e_EquptType.Water
                    Me.EquptType = CardIdentification.Connect.ConnectInfo.e_EquptType.POS
                Case CardIdentification.Connect.ConnectInfo.e_EquptType.POS
                    Me.EquptType = CardIdentification.Connect.ConnectInfo.e_EquptType.FC989M
                Case CardIdentification.Connect.ConnectInfo.e_EquptType.FC989M
                    Me.EquptType = CardIdentification.Connect.ConnectInfo.e_EquptType.Water
            End Select
            Return Me.EquptType
        End Function
    End Class

#End Region

#Region " IO "

    ''' <summary>
    ''' Sends ReadSN with the next device type. A timeout retries at once with the following type. A
    ''' connection error returns the port to step 0 so the loop retries on a later pass.
    ''' </summary>
    Public Sub SearchSN(ByVal status As SerialPortStatus)

        Dim oInfo As ConnectInfo = Me.GetConnInfo(status.GetNextType)
        ' The port number is passed without its prefix, e.g. "COM3" becomes "3"; the callbacks
        ' rebuild "COM3" to find the status again.
        oInfo.CommPort = status.COM.Replace("COM", String.Empty)
        status.WorkStatus = 1

        oInfo.CommandAchieve = Sub(o As CardIdentification.Connect.ConnectInfo, c As Integer, v As Object)
                                   Me.ReadSNAchieve(o, v)
                               End Sub
        oInfo.CommandTimeout = Sub(o1 As CardIdentification.Connect.ConnectInfo, c1 As Integer, f1 As Integer, v1 As Object)
                                   Me.ReadSNTimeout(o1)
                               End Sub
        oInfo.ConnectError = Sub(o2 As CardIdentification.Connect.ConnectInfo, c2 As Integer, v2 As Object)
                                 status.WorkStatus = 0
                             End Sub

        mIO.Command(oInfo, "ReadSN")

    End Sub

    ''' <summary>
    ''' Re-reads the serial number with the stored type, SN and password. The same number keeps the
    ''' port at step 4. A different number means another controller is attached, so the screen is
    ''' cleared and that controller goes through the password and card-check steps. Timeout or error
    ''' clears the screen and returns to step 0.
    ''' </summary>
    Public Sub CheckOnline(ByVal status As SerialPortStatus)

        Dim oInfo As ConnectInfo = Me.GetConnInfo(status.EquptType)
        oInfo.SN = status.SearchSN
        oInfo.Password = status.ConnectPassword
        oInfo.CommPort = status.COM.Replace("COM", String.Empty)
        status.WorkStatus = 5

        Dim actiontimeout As Action = Sub()
                                          ClearTxt()
                                          ShowTip("请使用RS485连接控制器！", Color.Red)
                                          status.WorkStatus = 0
                                      End Sub
        oInfo.CommandAchieve = Sub(o As CardIdentification.Connect.ConnectInfo, c As Integer, v As Object)
                                   Dim sn As String = v
                                   If status.SearchSN = v Then
                                       status.WorkStatus = 4
                                       Return
                                   End If
                                   Me.ClearTxt()
                                   Me.ShowTip("正在检查控制器....")

                                   Me.ReadSNAchieve(o, sn)
                               End Sub
        oInfo.CommandTimeout = Sub(a0 As ConnectInfo, a1 As Integer, a2 As Integer, a3 As Object)
                                   actiontimeout()
                               End Sub
        oInfo.ConnectError = Sub(a0 As ConnectInfo, a1 As Integer, a2 As Object)
                                 actiontimeout()
                             End Sub

        mIO.Command(oInfo, "ReadSN")

    End Sub

    ''' <summary>
    ''' Stores the serial number and sends ReadConnPassword on the same ConnectInfo. Only
    ''' CommandAchieve is replaced, so timeout and error handlers set earlier on it stay in effect.
    ''' </summary>
    Public Sub ReadSNAchieve(ByVal oInfo As ConnectInfo, ByVal sSN As String)

        Dim sCom As String = String.Format("COM{0}", oInfo.CommPort)
        Dim stu As SerialPortStatus = mSerialPortStatus.Item(sCom)

        If stu Is Nothing Then Return

        stu.SearchSN = sSN
        oInfo.SN = sSN

        oInfo.CommandAchieve = Sub(o As CardIdentification.Connect.ConnectInfo, c As Integer, v As Object)
                                   Dim sPassword As String = v
                                   Me.ReadPasswordAchieve(o, sPassword)
                               End Sub
        mIO.Command(oInfo, "ReadConnPassword")
    End Sub

    Public Sub ReadSNTimeout(ByVal oInfo As ConnectInfo)

        Dim sCom As String = String.Format("COM{0}", oInfo.CommPort)
        Dim stu As SerialPortStatus = mSerialPortStatus.Item(sCom)

        If stu Is Nothing Then Return

        Me.SearchSN(stu)
    End Sub

    ''' <summary>
    ''' Stores the connection password, sets step 3 and sends GetICCheckPassword. The reply's "Use"
    ''' item sets the label, button text and IsICChecked, and makes this port the button's target. A
    ''' timeout marks the controller as not supporting card control. Both outcomes end at step 4, so
    ''' the loop keeps checking that the controller is online.
    ''' </summary>
    Public Sub ReadPasswordAchieve(ByVal oInfo As ConnectInfo, ByVal connPassword As String)

        Dim sCom As String = String.Format("COM{0}", oInfo.CommPort)
        Dim stu As SerialPortStatus = mSerialPortStatus.Item(sCom)

        If stu Is Nothing Then Return

        stu.ConnectPassword = connPassword
        oInfo.Password = connPassword
        stu.IsICChecked = False
        stu.WorkStatus = 3

        ' Invoke blocks the callback thread until the UI shows the new serial number.
        Me.Invoke(Sub()
                      Me.txtSN.Text = stu.SearchSN
                      Me.lblWorkStatus.Text = String.Empty
                      Me.ShowTip("正在检查是否支持控卡....", Color.Magenta)
                  End Sub)

        oInfo.CommandAchieve = Sub(o As ConnectInfo, c As Integer, v As Object)

                                   Me.Invoke(Sub()

                                                 If TryCast(v, Microsoft.VisualBasic.Collection)("Use") Then
                                                     Me.lblWorkStatus.Text = "已控卡"
                                                     Me.lblWorkStatus.ForeColor = Color.Blue
                                                     Me.butSet.Text = "解除控卡"
                                                     stu.IsICChecked = True
                                                 Else
                                                     Me.lblWorkStatus.Text = "未控卡"
                                                     Me.lblWorkStatus.ForeColor = Color.Red
                                                     Me.butSet.Text = "控卡"
                                                     stu.IsICChecked = False
                                                 End If
                                                 Me.butSet.Visible = True

                                                 Me.ShowTip("控制器在线", Color.Blue)

                                                 stu.WorkStatus = 4

                                                 Me.mSearchCOM = stu

                                             End Sub)
                               End Sub

        Dim actiontimeout As Action = Sub()
                                          Me.lblWorkStatus.Text = "不支持控卡"
                                          Me.lblWorkStatus.ForeColor = Color.Red
                                          Me.butSet.Visible = False
                                          Me.ShowTip("请更换控制器！", Color.Red)

                                          stu.WorkStatus = 4

                                          mSearchCOM = Nothing

                                      End Sub

        oInfo.CommandTimeout = Sub(a As CardIdentification.Connect.ConnectInfo, c As Integer, d As Integer, e As Object)

                                   Me.Invoke(actiontimeout)

                               End Sub

        mIO.Command(oInfo, "GetICCheckPassword")

    End Sub

#End Region

    ''' <summary>
    ''' Common settings for every command: serial connection at 19200 baud, placeholder port 1 that
    ''' callers replace, unread SN, and the type's empty password. POS uses a 16-character password
    ''' and other types an 8-character one.
    ''' </summary>
    Public Function GetConnInfo(ByVal et As ConnectInfo.e_EquptType) As ConnectInfo
        Dim oInfo As New ConnectInfo
        oInfo.ConnType = ConnectInfo.e_ConnectType.OnComm
        oInfo.CommBaudrate = 19200
        oInfo.CommPort = 1
        oInfo.EquptType = et
        oInfo.SN = NullSN
        oInfo.Password = NullConnPassword
        oInfo.RestartCount = 0
        oInfo.TimeOutMSEL = 200

        If et = ConnectInfo.e_EquptType.POS Then
            oInfo.Password = NullConnPassword_POS
        End If

        Return oInfo
    End Function

#End Region

#Region "SetIC"

    ''' <summary>
    ''' Disables the button until the write answers. The written flag is the opposite of the current
    ''' state, and IsICChecked is flipped only when the controller confirms.
    ''' </summary>
    Private Sub butSet_Click(sender As Object, e As EventArgs) Handles butSet.Click
        Me.butSet.Enabled = False

        If mSearchCOM Is Nothing Then
            ClearTxt()
            Return
        End If

        Dim oInfo As ConnectInfo = Me.GetConnInfo(mSearchCOM.EquptType)
        oInfo.SN = mSearchCOM.SearchSN
        oInfo.Password = mSearchCOM.ConnectPassword
        oInfo.CommPort = mSearchCOM.COM.Replace("COM", String.Empty)

        oInfo.CommandAchieve = Sub(a As CardIdentification.Connect.ConnectInfo, b As Integer, c As Object)

                                   ' Flipped outside Invoke, so the UI block below reads the new
                                   ' value.
                                   mSearchCOM.IsICChecked = (mSearchCOM.IsICChecked = False)

                                   Me.Invoke(Sub()
                                                 If mSearchCOM.IsICChecked Then
                                                     Me.lblWorkStatus.Text = "已控卡"
                                                     Me.lblWorkStatus.ForeColor = Color.Blue
                                                     Me.butSet.Text = "解除控卡"
                                                 Else
                                                     Me.lblWorkStatus.Text = "未控卡"
                                                     Me.lblWorkStatus.ForeColor = Color.Red
                                                     Me.butSet.Text = "控卡"
                                                 End If
                                                 Me.butSet.Enabled = True

                                             End Sub)

                               End Sub
        Dim actiontimeout As Action = Sub()
                                          Me.Invoke(Sub()
                                                        Me.ShowTip("请使用RS485连接控制器！", Color.Red)
                                                        ' The step is reset before ClearTxt, because
                                                        ' ClearTxt sets mSearchCOM to Nothing.
                                                        mSearchCOM.WorkStatus = 0
                                                        Me.butSet.Enabled = True
                                                        ClearTxt()
                                                    End Sub)

                                      End Sub
        oInfo.CommandTimeout = Sub(a0 As CardIdentification.Connect.ConnectInfo, a1 As Integer, a2 As Integer, a3 As Object)
                                   actiontimeout()
                               End Sub
        oInfo.ConnectError = Sub(a5 As CardIdentification.Connect.ConnectInfo, a6 As Integer, a7 As Object)
                                 actiontimeout()
                             End Sub

        ' The write gets 500 instead of the default 200.
        oInfo.TimeOutMSEL = 500

        ' Sends the new flag with the check section's number, its password and the fixed
        ' SectionData value.
        mIO.Command(oInfo, "SetICCheckPassword", Not mSearchCOM.IsICChecked, SectionNum, SectionPassword, SectionData)

    End Sub

#End Region


End Class
