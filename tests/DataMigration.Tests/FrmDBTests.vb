Imports 数据迁移工具

Public Class FrmDBTests
    <Fact>
    Public Sub LoginKindShowsAndHidesUserFields()
        Using f As New FrmDB
            f.Show()
            ' A Windows login hides the user and password boxes. A SQL login shows them again,
            ' which is checked through the user box and the password label.
            f.RadWindow.Checked = True
            Assert.False(f.TxtDBUser.Visible)
            Assert.False(f.TxtDBPassword.Visible)
            f.RadSQLUser.Checked = True
            Assert.True(f.TxtDBUser.Visible)
            Assert.True(f.LblDBPassword.Visible)
        End Using
    End Sub
End Class
