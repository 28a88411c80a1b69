Imports 数据迁移工具

Public Class FrmDBSqlServerTests

    <Fact>
    Public Sub SqlServerConnectionTestPassesWithTheLoginAndFailsWithAWrongPassword()
        Using s = SqlStandIn.Start(), f As New FrmDB
            f.Show()
            f.TxtSQLPath.Text = s.Server
            f.TxtDataBaseName.Text = "Card3500"
            f.RadSQLUser.Checked = True
            f.TxtDBUser.Text = s.User
            f.TxtDBPassword.Text = s.Password
            ' With a SQL login, one box reports that the test passed. The log names the server but
            ' contains no password text, compared ignoring case.
            Assert.Equal({"连接测试正常！"}, Answer(AddressOf f.ButTestConnectSQL.PerformClick))
            Assert.Contains(s.Server, f.TxtLog.Text)
            Assert.DoesNotContain("password", f.TxtLog.Text, StringComparison.OrdinalIgnoreCase)

            f.TxtDBPassword.Text = "wrong"
            ' A wrong password gives exactly one box, which starts with the failure text and
            ' carries the server's "Login failed" message.
            Dim text = Answer(AddressOf f.ButTestConnectSQL.PerformClick).Single()
            Assert.StartsWith("测试连接数据库失败！", text)
            Assert.Contains("Login failed", text)
        End Using
    End Sub
End Class
