Public Class LoginDatabaseTests

    <Fact>
    Public Sub ConnectionChecksTheDatabaseVersionAndOpensItForTheLogin()
        Using s = SqlStandIn.Start()
            ' The first connection creates the version row and the upload tables, the next one finds them.
            For i As Integer = 1 To 2
                Using db As New SqlServer
                    Assert.True(db.Connection(DBLogMode.OnSQLServer, s.User, s.Password, "Card3500", s.Server))
                    Assert.Equal(0, db.GetErrCode())
                End Using
            Next
            ' As ModMain.Main joins them, the login's BLL reads the administrator from that database.
            DBFactory.connectionString = SqlServer.connectionString
            Using bll As New BLL
                Assert.Equal("admin", bll.GetAdminUserDetial().UserName.Trim())
            End Using
        End Using
    End Sub

End Class
