Imports ICEdit.Model
Imports DataTool

Public Class FrmLogin
    Private mLogin As Boolean
    Private mUser As UserDetial
    Private mErrCount As Integer

    Public Function IsLogin() As Boolean
        Return mLogin
    End Function

    ''' <summary>
    ''' The form opens with both buttons disabled and the password box read-only. The short timer
    ''' lets the form show before the database check runs, and the two text boxes start empty.
    ''' </summary>
    Private Sub FrmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mLogin = False
        SetEnabled(False)

        TmrIni.Interval = 100
        TmrIni.Enabled = True
        ShowTip(String.Empty)

        TxtPassword.Text = String.Empty
        TxtUser.Text = String.Empty
    End Sub
    Private Sub SetEnabled(bValue As Boolean)
        Me.ButExit.Enabled = bValue
        Me.ButLogin.Enabled = bValue

        ' Read-only is the inverse of the flag, so the password can only be typed while the
        ' buttons are enabled.
        Me.TxtPassword.ReadOnly = bValue = False

    End Sub

    Private Sub TmrIni_Tick(sender As System.Object, e As System.EventArgs) Handles TmrIni.Tick
        ' The timer is stopped before connecting so the check runs once, not every 100 ms.
        TmrIni.Enabled = False

        ConnectDB()

    End Sub
    Private Sub ConnectDB()

        ShowTip("正在连接数据库，请稍后....")

        ' The database work runs on a background task, so every change to the form from inside it
        ' goes through Me.Invoke.
        ModMain.NewTask(
            Sub()

                Dim sSoftData As String = IO.Path.Combine(Application.StartupPath, "SoftData.bin")
                If IO.File.Exists(sSoftData) = False Then
                    ' 缺少数据文件
                    Me.Invoke(
                        Sub()
                            ShowErr("缺少数据文件 SoftData.bin")
                            Me.ButExit.Enabled = True
                            ' Return here only leaves the invoked lambda, so the Exit Sub below is
                            ' what stops the task.
                            Return
                        End Sub
                    )
                    Exit Sub
                End If

                Dim db = DBFactory.GetClientDB()
                Try

                    ' Opening and closing the connection at once serves as the connectivity test;
                    ' any failure jumps to the Catch branch.
                    db.Connection.Open()
                    db.Connection.Close()

                    Dim oBLL As New BLL
                    Dim oAdmin = oBLL.GetAdminUserDetial()

                    Me.Invoke(
                        Sub()
                            TxtUser.Text = oAdmin.UserName.Trim()
                            mUser = oAdmin
                            ' The stored password is trimmed here so that ButLogin_Click can
                            ' compare it directly with the typed text.
                            mUser.UserPassword = mUser.UserPassword.Trim()

                            ShowTip("数据库连接成功，请输入密码！")
                            SetEnabled(True)

                            TxtPassword.Focus()

                        End Sub
                    )

                Catch ex As Exception

                    Me.Invoke(
                        Sub()
                            ShowErr("数据库连接失败！" & Chr(13) & Chr(10) & "请使用一卡通软件检查数据库连接参数！")
                            ' On failure only Exit is enabled, so login is never possible in this
                            ' session.
                            Me.ButExit.Enabled = True
                            Return
                        End Sub
                    )
                Finally
                    ' The connection object is disposed on every path out of the Try, on the
                    ' background thread that created it.
                    db.Dispose()
                    db = Nothing
                End Try
            End Sub
        )
    End Sub
    Private Sub ShowTip(sText As String)
        LblTip.Text = sText
        LblTip.ForeColor = Color.Blue
    End Sub
    Private Sub ShowErr(sText As String)
        LblTip.Text = sText
        LblTip.ForeColor = Color.Red
    End Sub

    Private Sub ButLogin_Click(sender As System.Object, e As System.EventArgs) Handles ButLogin.Click
        Dim sInput = TxtPassword.Text
        ' Input shorter than 4 characters only shows a prompt and does not count as a failed
        ' attempt.
        If sInput.Length < 4 Then
            MsgBoxTip("请输入管理员密码！")
            Return
        End If
        If sInput <> mUser.UserPassword Then
            MsgBoxErr("管理员密码输入错误！")
            mErrCount = mErrCount + 1
            ' The counter starts at 0, so the form closes on the fourth wrong password (count 4 >
            ' 3), with mLogin still False.
            If mErrCount > 3 Then
                Me.Close()
            End If
        Else
            mLogin = True
            Me.Close()
        End If


    End Sub

    Private Sub ButExit_Click(sender As System.Object, e As System.EventArgs) Handles ButExit.Click
        Me.Close()
    End Sub

    Private Sub TxtPassword_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles TxtPassword.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter reuses the button handler; the event args are never read, so Nothing is
            ' passed.
            ButLogin_Click(sender, Nothing)
        End If
    End Sub

End Class
