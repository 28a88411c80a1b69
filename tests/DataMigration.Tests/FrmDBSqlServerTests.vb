Imports System.Reflection
Imports System.Windows.Forms
Imports 数据迁移工具

Public Class FrmDBSqlServerTests

    ''' <summary>Clicks the button and closes the one message box it shows; returns the box's text.</summary>
    Private Shared Function ClickForBox(b As Button) As String
        Dim text As String = Nothing
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick,
                Sub()
                    Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    If box Is Nothing OrElse text IsNot Nothing Then Exit Sub
                    text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                    box.DialogResult = DialogResult.OK
                End Sub
            t.Start()
            b.PerformClick()
        End Using
        Return text
    End Function

    <Fact>
    Public Sub SqlServerConnectionTestPassesWithTheLoginAndFailsWithAWrongPassword()
        Using s = SqlStandIn.Start(), f As New FrmDB
            f.Show()
            f.TxtSQLPath.Text = s.Server
            f.TxtDataBaseName.Text = "Card3500"
            f.RadSQLUser.Checked = True
            f.TxtDBUser.Text = s.User
            f.TxtDBPassword.Text = s.Password
            Assert.Equal("连接测试正常！", ClickForBox(f.ButTestConnectSQL))
            Assert.Contains(s.Server, f.TxtLog.Text)
            Assert.DoesNotContain("password", f.TxtLog.Text, StringComparison.OrdinalIgnoreCase)

            f.TxtDBPassword.Text = "wrong"
            Dim text = ClickForBox(f.ButTestConnectSQL)
            Assert.StartsWith("测试连接数据库失败！", text)
            Assert.Contains("Login failed", text)
        End Using
    End Sub
End Class
