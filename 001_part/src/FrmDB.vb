' Copies an access-control database from an Access .mdb file into a SQL Server database, replacing
' the SQL Server rows table by table. The form collects both sets of connection settings, and on a
' worker thread TransformDB first checks that both databases carry the same DataBaseVer value. It
' then runs the Input* steps in a fixed order; each step bulk-copies tables through TableTransform
' and then rewrites foreign-key columns through UpdateTableCol. Keyed tables get a temporary
' Access_<key> column that holds the old Access key beside the new SQL Server key, and each remap
' matches old keys against it. A referenced table must therefore be imported before the tables
' that point at it, and DeleteTmpCol must run last. The worker and the stop button share
' mTransform, which the steps poll between tables, and every control update goes through
' Me.Invoke.
Imports System.Threading
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class FrmDB
    ''' <summary>
    ''' True while a migration runs. The button handler sets it False to ask for a stop, and
    ''' TableTransform sets it False after a failed bulk copy. The worker checks it only between
    ''' steps, so a stop takes effect at the next check, not in the middle of a table.
    ''' </summary>
    Private mTransform As Boolean
    ''' <summary>
    ''' These connections are opened by TransformDB and shared by every step and helper for the
    ''' whole run. TableTransform also opens its own short-lived SQL Server connection for each bulk
    ''' copy.
    ''' </summary>
    Private mDBAccess As OleDbConnection
    Private mDBSQL As SqlConnection
    ''' <summary>
    ''' 存储部分表的形态，用于更新数据库时使用
    ''' </summary>
    ''' <remarks></remarks>
    Private mDataSet As DataSet
    
    ''' <summary>
    ''' Both radio handlers test RadWindow, so the user name and password boxes show only for SQL
    ''' Server authentication. Because either button may raise the change, handling both keeps the
    ''' panel consistent.
    ''' </summary>
    Private Sub RadWindow_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadWindow.CheckedChanged
        ShowSQLUserPanel(Not RadWindow.Checked)
    End Sub

    Private Sub RadSQLUser_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadSQLUser.CheckedChanged
        ShowSQLUserPanel(Not RadWindow.Checked)
    End Sub

    Private Sub ShowSQLUserPanel(ByVal bShow As Boolean)
        LblDBUser.Visible = bShow
        TxtDBUser.Visible = bShow
        LblDBPassword.Visible = bShow
        TxtDBPassword.Visible = bShow
    End Sub

    ''' <summary>
    ''' Builds a Jet 4.0 OLE DB connection string for the chosen .mdb file with the Admin user. The
    ''' connect button and TransformDB both read TxtAccessPath through this method.
    ''' </summary>
    Private Function GetAccessConnectString() As String
        Dim oSQL As OleDbConnectionStringBuilder
        oSQL = New OleDbConnectionStringBuilder
        oSQL("Provider") = "Microsoft.Jet.OLEDB.4.0"
        oSQL("Data Source") = TxtAccessPath.Text
        oSQL("User Id") = "Admin"
        Return oSQL.ConnectionString
    End Function

    ''' <summary>
    ''' Builds the SQL Server connection string from the form fields with a 10-second connect
    ''' timeout. It uses Windows authentication (SSPI) when RadWindow is checked and the typed user
    ''' and password otherwise. It is called again for every bulk copy, so the fields must not
    ''' change during a run, and SetLock makes them read-only.
    ''' </summary>
    Private Function GetSQLServerConnectString() As String
        Dim oSQL As SqlConnectionStringBuilder
        oSQL = New SqlConnectionStringBuilder
        oSQL("Connect Timeout") = 10
        oSQL("server") = TxtSQLPath.Text
        oSQL("database") = TxtDataBaseName.Text
        If RadWindow.Checked Then
            oSQL("Integrated Security") = "SSPI"
            oSQL("Persist Security Info") = "true"
        Else
            oSQL("uid") = TxtDBUser.Text
            oSQL("password") = TxtDBPassword.Text
        End If
        Return oSQL.ConnectionString
    End Function

    ''' <summary>
    ''' Opens the Access file and counts CardList rows to confirm that the file holds the expected
    ''' table, then reports success in a message box.
    ''' </summary>
    Private Sub ButConnect_Click(sender As System.Object, e As System.EventArgs) Handles ButConnect.Click
        Dim oDBConnect As OleDbConnection

        If TxtAccessPath.Text.Length = 0 Then
            MsgBox("没有选择Access数据库！", MsgBoxStyle.Critical, "错误")
            Exit Sub
        End If

        Try
            oDBConnect = New OleDbConnection(GetAccessConnectString())
            oDBConnect.Open()
        Catch ex As Exception
            MsgBox("连接数据库失败！" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "错误")
            Exit Sub
        End Try

        Dim oCmd As OleDbCommand

        oCmd = oDBConnect.CreateCommand()
        oCmd.CommandText = "Select count(*) from CardList"
        oCmd.ExecuteScalar()
        MsgBox("连接数据库完毕！", MsgBoxStyle.Information, "提示")

    End Sub

    ''' <summary>
    ''' Restricts the dialog to .mdb files, the format the Jet 4.0 provider in
    ''' GetAccessConnectString opens.
    ''' </summary>
    Private Sub ButSelectAccess_Click(sender As System.Object, e As System.EventArgs) Handles ButSelectAccess.Click
        OpenDlg.InitialDirectory = "c:\"
        OpenDlg.Filter = "Access 数据库文件 (*.mdb)|*.mdb"
        OpenDlg.FilterIndex = 1
        OpenDlg.RestoreDirectory = True

        If OpenDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TxtAccessPath.Text = OpenDlg.FileName
        End If
    End Sub

    ''' <summary>
    ''' Shows the connection string in the log box with the password removed, then opens a
    ''' connection and counts CardList rows as the test.
    ''' </summary>
    Private Sub ButTestConnectSQL_Click(sender As System.Object, e As System.EventArgs) Handles ButTestConnectSQL.Click
        Dim oSQLConnect As SqlConnection

        If TxtDataBaseName.Text.Length = 0 Then
            MsgBox("请输入数据库连接信息！", MsgBoxStyle.Critical, "提示")
            Exit Sub
        End If

        Try
            ' A second builder is parsed from the same string so the password can be removed for
            ' display while the real connection still receives it.
            Dim oLogSQL As New SqlConnectionStringBuilder(GetSQLServerConnectString())
            oLogSQL.Remove("password")
            TxtLog.Text = oLogSQL.ConnectionString
            oSQLConnect = New SqlConnection(GetSQLServerConnectString())
            oSQLConnect.Open()
        Catch ex As Exception
            MsgBox("测试连接数据库失败！" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "提示")
            Exit Sub
        End Try

        Dim oCmd As SqlCommand

        oCmd = oSQLConnect.CreateCommand()
        oCmd.CommandText = "Select count(*) from CardList"
        oCmd.ExecuteScalar()
        oSQLConnect.Close()
        MsgBox("连接测试正常！", MsgBoxStyle.Information, "提示")

    End Sub

    ''' <summary>
    ''' Locks every connection input while a migration runs, because the worker thread rebuilds
    ''' connection strings from these controls for each bulk copy. BuTransform is not locked because
    ''' it doubles as the stop button.
    ''' </summary>
    Private Sub SetLock(bLock As Boolean)
        TxtSQLPath.ReadOnly = bLock
        TxtDataBaseName.ReadOnly = bLock
        TxtDBUser.ReadOnly = bLock
        TxtDBPassword.ReadOnly = bLock
        TxtAccessPath.ReadOnly = bLock
        ButSelectAccess.Enabled = Not bLock
        ButConnect.Enabled = Not bLock
        ButTestConnectSQL.Enabled = Not bLock
        RadSQLUser.Enabled = Not bLock
        RadWindow.Enabled = Not bLock
    End Sub

    Private Sub FrmDB_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        SetLock(False)
        mTransform = False
    End Sub

    ''' <summary>
    ''' The first click validates the input, asks for confirmation and starts TransformDB on a new
    ''' thread. A click while a run is active only clears mTransform and disables the button;
    ''' SetOver re-enables it once the worker has finished.
    ''' </summary>
    Private Sub BuTransform_Click(sender As System.Object, e As System.EventArgs) Handles BuTransform.Click
        If mTransform = False Then
            ' Only the Access path and the database name are checked here. A blank server name is
            ' left to the connection attempt to reject.
            If TxtAccessPath.Text.Length = 0 Or TxtDataBaseName.Text.Length = 0 Then
                MsgBox("请输入或选择数据库连接信息！", MsgBoxStyle.Critical, "提示")
                Exit Sub
            End If
            If MsgBox("此操作将会覆盖SQL Server数据库中的原有数据，进行操作前，请SQL Server备份数据库，请确认是否进行？", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, "警告") = MsgBoxResult.No Then
                Exit Sub
            End If
            ' The inputs are locked and the flag is set before the thread starts, so the worker's
            ' first check sees mTransform True unless the user has already pressed stop.
            SetLock(True)
            mTransform = True
            BuTransform.Text = "停止"
            Dim oThread As Thread

            oThread = New Thread(New ThreadStart(AddressOf TransformDB))
            oThread.Start()
        Else
            mTransform = False
            ' Disabling the button prevents a restart before the worker has noticed the stop and
            ' called SetOver.
            BuTransform.Enabled = False
        End If
    End Sub

    '设置转换结束
    Private Sub SetOver(Optional bShowOK As Boolean = False)
        ' Runs its body on the UI thread through Invoke because the worker thread calls it. It
        ' unlocks the inputs, clears mTransform and restores the button text and state. The
        ' connection and version failure paths call it without bShowOK, so the completion message
        ' appears only at the end of the import path.
        Me.Invoke(
        Sub()
            SetLock(False)
            mTransform = False
            BuTransform.Text = "转换"
            BuTransform.Enabled = True
            If bShowOK Then
                MsgBox("数据转换完毕！", MsgBoxStyle.Information, "提示")
            End If
        End Sub)
    End Sub

    '设置提示标题
    Private Sub SetTip(sValue As String)
        Me.Invoke(
        Sub()
            LblTip.Text = sValue
        End Sub)
    End Sub

    '增加日志内容
    Private Sub AddLog(sLog As String)
        ' Prepends each entry, so the newest sits at the top of TxtLog. Invoke blocks the worker
        ' until the text box has been updated.
        Me.Invoke(
        Sub()
            TxtLog.Text = sLog & vbNewLine & TxtLog.Text
        End Sub)
    End Sub

    '初始化进度条
    Private Sub IniPsbar()
        ' The maximum of 13 equals the number of PsbarAdd calls on a full run: one after the
        ' version check, one after each of the eleven import steps, and one after DeleteTmpCol.
        ' The log is also cleared, so TxtLog shows only this run.
        Me.Invoke(
        Sub()
            Psbar.Value = 0
            Psbar.Maximum = 13
            TxtLog.Text = String.Empty
        End Sub)
    End Sub

    '进度条加一
    Private Sub PsbarAdd()
        Me.Invoke(
        Sub()
            Psbar.Value += 1
        End Sub)
    End Sub

    ''' <summary>
    ''' Body of the worker thread: opens both connections, compares versions, runs the import steps
    ''' in dependency order, drops the temporary columns and reports the elapsed time. Every step
    ''' after InputUserInfo runs only while mTransform is still True. A stop therefore skips all
    ''' later steps but still reaches DeleteTmpCol and closes both connections.
    ''' </summary>
    Private Sub TransformDB()
        IniPsbar()
        Dim oSw As Stopwatch

        oSw = New Stopwatch
        oSw.Start()
        mDBAccess = New OleDbConnection(GetAccessConnectString())
        mDBSQL = New SqlConnection(GetSQLServerConnectString())

        Try
            mDBAccess.Open()
            mDBSQL.Open()
        Catch ex As Exception
            MsgBox("连接数据库时发生错误！" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "错误")
            SetOver()
            Exit Sub
        End Try
        ' On a version mismatch nothing is imported. By this point CheckDBVer has added
        ' SystemValueByte to SystemInfo in whichever database lacked it, so the same DROP is sent
        ' to both databases.
        If CheckDBVer() = False Then
            MsgBox("两种数据库的版本不同，请使用门禁软件分别登陆一次两种数据库。", MsgBoxStyle.Critical, "错误")
            SetOver()
            Dim oCmd As OleDbCommand
            Dim oCmd2 As SqlCommand
            Dim sql As String = "ALTER TABLE [SystemInfo]       DROP COLUMN [SystemValueByte]"
            oCmd = mDBAccess.CreateCommand()
            oCmd.CommandText = sql
            oCmd.ExecuteNonQuery()
            oCmd2 = mDBSQL.CreateCommand()
            oCmd2.CommandText = sql
            oCmd2.ExecuteNonQuery()
            mDBAccess.Close()
            mDBSQL.Close()
        Else
            PsbarAdd()
            ' A new mDataSet is created for each run. It gathers the new-key and Access-key pairs
            ' loaded by AddTable and is disposed at the end.
            mDataSet = New DataSet
            InputUserInfo()
            PsbarAdd()
            ' ClearElevatorInfo runs here, after users are imported and before personnel, doors
            ' and the later InputElevators refill of those tables.
            If mTransform Then
                ClearElevatorInfo()
                If mTransform Then
                    InputEmpl()
                    PsbarAdd()
                    If mTransform Then
                        InputDoorData()
                        PsbarAdd()
                        If mTransform Then
                            InputDoorCardRecord()
                            PsbarAdd()
                            If mTransform Then
                                InputWorkRule()
                                PsbarAdd()
                                If mTransform Then
                                    InputConference()
                                    PsbarAdd()
                                    If mTransform Then
                                        InputPatrol()
                                        PsbarAdd()
                                        If mTransform Then
                                            InputElevators()
                                            PsbarAdd()
                                            If mTransform Then
                                                InputElevatorsRecord()
                                                PsbarAdd()
                                                If mTransform Then
                                                    InputOfflineDoor()
                                                    PsbarAdd()
                                                    If mTransform Then
                                                        InputFPEqupt()
                                                        PsbarAdd()
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Runs even after a stop, because the Access_ columns added by the steps that did run
            ' must still be dropped.
            DeleteTmpCol()
            PsbarAdd()

            mDBAccess.Close()
            mDBSQL.Close()

            mDataSet.Dispose()
            mDataSet = Nothing

            mDBAccess = Nothing
            mDBSQL = Nothing
            oSw.Stop()
            Dim span As TimeSpan = oSw.Elapsed
            Dim sValue As String

            ' Only the Minutes, Seconds and Milliseconds components are shown, and milliseconds
            ' divided by 10 give hundredths. For example, 2 min 5.987 s gives 98.7, which the 00
            ' format shows as 99, so the text reads 02:05.99.
            sValue = "数据迁移完毕，总耗时：" & [String].Format("{0:00}:{1:00}.{2:00}", span.Minutes, span.Seconds, span.Milliseconds / 10)

            SetTip(sValue)
            AddLog(sValue)

            SetOver(True)
        End If 
    End Sub

    ''' <summary>
    ''' 删除临时字段（以免改变原有数据库）
    ''' </summary>
    ''' <remarks>2016 6 20 add</remarks>
    Private Sub DeleteTmpCol()
        ' Drops every Access_ column, plus SystemValueByte, only after the last remap, because the
        ' remaps read them. Each drop is tried on its own and its failure ignored, since a column
        ' exists only if its table was imported with a key. The loop bound 33 must equal the last
        ' filled index.
        Dim oCmd As SqlCommand
        oCmd = mDBSQL.CreateCommand()
        oCmd.CommandTimeout = 500
        Dim sCmd() As String = New String(100) {}
        sCmd(0) = " ALTER TABLE [UserList]         DROP COLUMN [Access_UserID] "
        sCmd(1) = " ALTER TABLE [Department]       DROP COLUMN [Access_DeptID] "
        sCmd(2) = " ALTER TABLE [PicImage]         DROP COLUMN [Access_PictureID]"
        sCmd(3) = " ALTER TABLE [Personnel]        DROP COLUMN [Access_PersonnelID]"
        sCmd(4) = " ALTER TABLE [Location]         DROP COLUMN [Access_LctnID]"
        sCmd(5) = " ALTER TABLE [Equipment]        DROP COLUMN [Access_EquptID]"
        sCmd(6) = " ALTER TABLE [MapWatch]         DROP COLUMN [Access_MapID]"
        sCmd(7) = " ALTER TABLE [LEDChunnel]       DROP COLUMN [Access_LEDChunnelID]"
        sCmd(8) = " ALTER TABLE [AreaList]         DROP COLUMN [Access_AreaID]"
        sCmd(9) = " ALTER TABLE [MultiVerify]      DROP COLUMN [Access_VerifyID]"
        sCmd(10) = "ALTER TABLE [Multi_GroupEmpl]  DROP COLUMN [Access_GroupEmplID]"
        sCmd(11) = "ALTER TABLE [Multi_GroupAdmin] DROP COLUMN [Access_GroupAdminID]"
        sCmd(12) = "ALTER TABLE [RecordAVIList]    DROP COLUMN [Access_AVIID]"
        sCmd(13) = "ALTER TABLE [RecordImage]      DROP COLUMN [Access_RecordImageID]"
        sCmd(14) = "ALTER TABLE [WorkTimeGroup]    DROP COLUMN [Access_WorkTimeGroupID]"
        sCmd(15) = "ALTER TABLE [WorkSheet]        DROP COLUMN [Access_SheetID]"
        sCmd(16) = "ALTER TABLE [WorkLeaveType]    DROP COLUMN [Access_LeaveTypeID]"

        sCmd(17) = "ALTER TABLE [ConferenceRoom]   DROP COLUMN [Access_RoomID]"
        sCmd(18) = "ALTER TABLE [ConferenceList]   DROP COLUMN [Access_CfID]"

        sCmd(19) = "ALTER TABLE [PatrolRoute]      DROP COLUMN [Access_RouteID]"
        sCmd(20) = "ALTER TABLE [PatrolEmplGroup]  DROP COLUMN [Access_GroupID]"
        sCmd(21) = "ALTER TABLE [PatrolProject]    DROP COLUMN [Access_ProjectID]"
        sCmd(22) = "ALTER TABLE [PatrolMap]        DROP COLUMN [Access_MapID]"

        sCmd(23) = "ALTER TABLE [ElevatorGroup]    DROP COLUMN [Access_ElevatorGroupID]"
        sCmd(24) = "ALTER TABLE [Elevators]        DROP COLUMN [Access_ElevatorID]"

        sCmd(25) = "ALTER TABLE [SystemInfo]       DROP COLUMN [SystemValueByte]"

        sCmd(26) = "ALTER TABLE [Equipment_FP]     DROP COLUMN [Access_EquptID]"

        sCmd(27) = "ALTER TABLE [EleInterface]        DROP COLUMN [Access_EquptID]     "
        sCmd(28) = "ALTER TABLE [EleIntercomProtocol] DROP COLUMN [Access_ProtocolID]  "
        sCmd(29) = "ALTER TABLE [AreaCheckInOut]      DROP COLUMN [Access_AreaID]      "
        sCmd(30) = "ALTER TABLE [AreaLockInteraction] DROP COLUMN [Access_AreaID]      "
        sCmd(31) = "ALTER TABLE [EmplOfEqupt]         DROP COLUMN [Access_EmplOfEquptID]"
        sCmd(32) = "ALTER TABLE [CardRecord]          DROP COLUMN [Access_CardRecordID]"
        sCmd(33) = "ALTER TABLE [LEDSubordinate]      DROP COLUMN [Access_LEDSubID]"
        Dim i As Integer
        For i = 0 To 33
            Try
                oCmd.CommandText = sCmd(i)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try
        Next
        oCmd = Nothing
        sCmd = Nothing
    End Sub

    ''' <summary>
    ''' 清除原有SQL中的配置
    ''' </summary>
    ''' <remarks>2015 10 10 add</remarks>
    Private Sub ClearElevatorInfo()
        ' Empties seven SQL Server tables (elevator, work definition and intercom protocol
        ' tables). Unlike TableTransform there is no Try around the deletes, so each listed table
        ' must exist in the SQL Server database.
        Dim aDelSQL As List(Of String)
        aDelSQL = New List(Of String)(20)

        Dim oCmd As SqlCommand
        oCmd = mDBSQL.CreateCommand()

        aDelSQL.Add("Delete From DelCardOnElevator")
        aDelSQL.Add("Delete From ElevatorPassword")
        aDelSQL.Add("Delete From ElevatorPorts")
        aDelSQL.Add("Delete From EmplOfElevators")
        aDelSQL.Add("Delete From WorkDefine")
        aDelSQL.Add("Delete From EleIntercomProtocol")
        aDelSQL.Add("Delete From EleIntercomProtocolCustom")

        Dim i As Integer
        For i = 0 To aDelSQL.Count - 1
            oCmd.CommandText = aDelSQL(i)
            oCmd.ExecuteNonQuery()
        Next
    End Sub


    ''' <summary>
    ''' Runs after InputElevators and InputEmpl because its remaps read Access_ElevatorID and
    ''' Access_PersonnelID. Those columns exist only until DeleteTmpCol runs.
    ''' </summary>
    Private Sub InputElevatorsRecord()
        TableTransform(New String() {"ElevatorRecord"})
        UpdateTableCol("ElevatorRecord", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("ElevatorRecord", "ElevatorID", "Elevators", "ElevatorID")
    End Sub
    ''' <summary>
    ''' Imports elevator groups only when SQL Server has an ElevatorGroup table, then the elevators,
    ''' their child tables, and the elevator interface and intercom tables. Each child remap follows
    ''' the TableTransform of its parent so that the parent's Access_ column is present.
    ''' </summary>
    Private Sub InputElevators()
        If CheckTable(mDBSQL.CreateCommand(), "ElevatorGroup") Then
            ' ElevatorGroup is imported first because both EmplOfElevators_IC and Elevators point
            ' at it.
            TableTransform("ElevatorGroup", "ElevatorGroupID")
            AddTable(mDataSet, "ElevatorGroup", "ElevatorGroupID,Access_ElevatorGroupID")
            If mTransform = False Then Exit Sub
            TableTransform({"EmplOfElevators_IC", "OfflineGroupList"})
            UpdateTableCol("EmplOfElevators_IC", "PersonnelID", "Personnel", "PersonnelID")
            UpdateTableCol("EmplOfElevators_IC", "ElevatorGroupID", "ElevatorGroup", "ElevatorGroupID")
            If mTransform = False Then Exit Sub
        End If
        TableTransform("Elevators", "ElevatorID")
        AddTable(mDataSet, "Elevators", "ElevatorID,Access_ElevatorID")
        ' Elevators.LctnID depends on Location, which InputDoorData has already imported.
        UpdateTableCol("Elevators", "LctnID", "Location", "LctnID")
        If CheckTable(mDBSQL.CreateCommand(), "ElevatorGroup") Then
            UpdateTableCol("Elevators", "ElevatorGroupID", "ElevatorGroup", "ElevatorGroupID")
            If mTransform = False Then Exit Sub
        End If

        TableTransform({"ElevatorPorts", "EmplOfElevators", "ElevatorPassword", "DelCardOnElevator"})
        UpdateTableCol("ElevatorPorts", "ElevatorID", "Elevators", "ElevatorID")
        UpdateTableCol("EmplOfElevators", "ElevatorID", "Elevators", "ElevatorID")
        UpdateTableCol("EmplOfElevators", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("ElevatorPassword", "ElevatorID", "Elevators", "ElevatorID")
        UpdateTableCol("DelCardOnElevator", "ElevatorID", "Elevators", "ElevatorID")

        If mTransform Then
            ' EleIntercomProtocol is imported before the ProtocolID remaps of EleInterface and
            ' EleIntercomProtocolCustom so that its Access_ProtocolID is available.
            TableTransform("EleInterface", "EquptID")
            TableTransform("EleIntercomProtocol", "ProtocolID")
            AddTable(mDataSet, "EleInterface", "EquptID,Access_EquptID")

            TableTransform({"EleIntercomProtocolCustom", "EleInterfaceDoor"})
            UpdateTableCol("EleInterface", "ProtocolID", "EleIntercomProtocol", "ProtocolID")
            ' MasterEquptID points into EleInterface itself. The set-based overload would place
            ' one table name on both sides of its match, so the key pairs that AddTable loaded
            ' into mDataSet are applied row by row instead.
            UpdateTableCol("EleInterface", "MasterEquptID", mDataSet.Tables("EleInterface"), "EquptID", "Access_EquptID")
            UpdateTableCol("EleInterfaceDoor", "EquptID", "EleInterface", "EquptID")
            UpdateTableCol("EleInterfaceDoor", "EleID", "Elevators", "ElevatorID")
            UpdateTableCol("EleIntercomProtocolCustom", "ProtocolID", "EleIntercomProtocol", "ProtocolID")
        End If
    End Sub
    ''' <summary>
    ''' Imports patrol equipment, routes, employee groups, projects, added records and maps. Each
    ''' parent comes before the tables whose keys point at it, and mTransform is checked between
    ''' stages.
    ''' </summary>
    Private Sub InputPatrol()

        TableTransform({"PatrolEqupt"})
        UpdateTableCol("PatrolEqupt", "EquptID", "Equipment", "EquptID")

        If mTransform Then
            TableTransform("PatrolRoute", "RouteID")
            AddTable(mDataSet, "PatrolRoute", "RouteID,Access_RouteID")

            If mTransform Then
                TableTransform({"PatrolRouteEqupt"})
                UpdateTableCol("PatrolRouteEqupt", "EquptID", "Equipment", "EquptID")
                UpdateTableCol("PatrolRouteEqupt", "RouteID", "PatrolRoute", "RouteID")

                If mTransform Then
                    TableTransform("PatrolEmplGroup", "GroupID")
                    AddTable(mDataSet, "PatrolEmplGroup", "GroupID,Access_GroupID")

                    If mTransform Then
                        TableTransform({"PatrolEmpl"})
                        UpdateTableCol("PatrolEmpl", "GroupID", "PatrolEmplGroup", "GroupID")
                        UpdateTableCol("PatrolEmpl", "PersonnelID", "Personnel", "PersonnelID")

                        If mTransform Then
                            TableTransform("PatrolProject", "ProjectID")
                            AddTable(mDataSet, "PatrolProject", "ProjectID,Access_ProjectID")
                            ' ProjectGroupID holds a PatrolEmplGroup key, so it is matched through
                            ' Access_GroupID even though the column names differ.
                            UpdateTableCol("PatrolProject", "ProjectGroupID", "PatrolEmplGroup", "GroupID")

                            If mTransform Then
                                TableTransform({"PatrolProjectRoute"})
                                UpdateTableCol("PatrolProjectRoute", "ProjectID", "PatrolProject", "ProjectID")
                                UpdateTableCol("PatrolProjectRoute", "RouteID", "PatrolRoute", "RouteID")

                                If mTransform Then
                                    TableTransform({"PatrolAddRecord"})
                                    UpdateTableCol("PatrolAddRecord", "PersonnelID", "Personnel", "PersonnelID")
                                    UpdateTableCol("PatrolAddRecord", "EquptID", "Equipment", "EquptID")
                                    ' UserID is matched against UserList.Access_UserID, created by
                                    ' InputUserInfo.
                                    UpdateTableCol("PatrolAddRecord", "UserID", "UserList", "UserID")
                                    If mTransform Then
                                        TableTransform("PatrolMap", "MapID")
                                        AddTable(mDataSet, "PatrolMap", "MapID,Access_MapID")

                                        If mTransform Then
                                            TableTransform({"PatrolMapEqupt"})
                                            UpdateTableCol("PatrolMapEqupt", "MapID", "PatrolMap", "MapID")
                                            UpdateTableCol("PatrolMapEqupt", "EquptID", "Equipment", "EquptID")

                                        End If 

                                    End If

                                End If

                            End If

                        End If 

                    End If

                End If 

            End If 

        End If 
    End Sub

    ''' <summary>
    ''' Imports rooms and conference lists as keyed tables, then the link tables.
    ''' ConferenceEmpl.EmplID is mapped through the Personnel keys even though its column name
    ''' differs.
    ''' </summary>
    Private Sub InputConference()
        TableTransform("ConferenceRoom", "RoomID")
        AddTable(mDataSet, "ConferenceRoom", "RoomID,Access_RoomID")
        If mTransform Then
            TableTransform("ConferenceList", "CfID")
            AddTable(mDataSet, "ConferenceList", "CfID,Access_CfID")

            If mTransform Then
                TableTransform({"ConferenceEqupt", "ConferenceEmpl"})
                UpdateTableCol("ConferenceEqupt", "EquptID", "Equipment", "EquptID")
                UpdateTableCol("ConferenceEqupt", "RoomID", "ConferenceRoom", "RoomID")

                UpdateTableCol("ConferenceEmpl", "CfID", "ConferenceList", "CfID")
                UpdateTableCol("ConferenceEmpl", "EmplID", "Personnel", "PersonnelID")
                UpdateTableCol("ConferenceEmpl", "EquptID", "Equipment", "EquptID")

            End If

        End If 
    End Sub

    ''' <summary>
    ''' Imports attendance tables in key order: time groups before periods and sheet lists, sheets
    ''' before sheet lists and work employees, and leave types before leave records. WorkEquptList,
    ''' WorkRule and WorkDefine are copied first, and of those only WorkEquptList gets a key
    ''' remapped.
    ''' </summary>
    Private Sub InputWorkRule()

        TableTransform({"WorkEquptList", "WorkRule", "WorkDefine"})
        UpdateTableCol("WorkEquptList", "EquptID", "Equipment", "EquptID")

        If mTransform Then
            TableTransform("WorkTimeGroup", "WorkTimeGroupID")
            AddTable(mDataSet, "WorkTimeGroup", "WorkTimeGroupID,Access_WorkTimeGroupID")

            If mTransform Then
                TableTransform({"WorkPeriod"})
                UpdateTableCol("WorkPeriod", "WorkTimeGroupID", "WorkTimeGroup", "WorkTimeGroupID")

                If mTransform Then
                    TableTransform("WorkSheet", "SheetID")
                    AddTable(mDataSet, "WorkSheet", "SheetID,Access_SheetID")

                    If mTransform Then
                        TableTransform({"WorkSheet_List", "WorkEmployee", "WorkList"})
                        UpdateTableCol("WorkSheet_List", "SheetID", "WorkSheet", "SheetID")
                        UpdateTableCol("WorkSheet_List", "WorkTimeGroupID", "WorkTimeGroup", "WorkTimeGroupID")
                        UpdateTableCol("WorkEmployee", "SheetID", "WorkSheet", "SheetID")
                        UpdateTableCol("WorkEmployee", "PersonnelID", "Personnel", "PersonnelID")
                        UpdateTableCol("WorkList", "PersonnelID", "Personnel", "PersonnelID")

                        If mTransform Then
                            TableTransform("WorkLeaveType", "LeaveTypeID")
                            AddTable(mDataSet, "WorkLeaveType", "LeaveTypeID,Access_LeaveTypeID")

                            If mTransform Then
                                TableTransform({"WorkLeaveRecord", "WorkEgressionRecord", "WorkOvertimeRecord", "WorkChanageListRecord", "WorkAddRecord"})
                                UpdateTableCol("WorkLeaveRecord", "PersonnelID", "Personnel", "PersonnelID")
                                UpdateTableCol("WorkLeaveRecord", "LeaveTypeID", "WorkLeaveType", "LeaveTypeID")
                                UpdateTableCol("WorkEgressionRecord", "PersonnelID", "Personnel", "PersonnelID")
                                UpdateTableCol("WorkOvertimeRecord", "PersonnelID", "Personnel", "PersonnelID")
                                UpdateTableCol("WorkChanageListRecord", "PersonnelID", "Personnel", "PersonnelID")
                                UpdateTableCol("WorkAddRecord", "PersonnelID", "Personnel", "PersonnelID")
                                UpdateTableCol("WorkAddRecord", "WorkTimeGroupID", "WorkTimeGroup", "WorkTimeGroupID")


                                If mTransform Then
                                    TableTransform({"WorkDayRecord", "WorkMonthRecord"})
                                    UpdateTableCol("WorkDayRecord", "PersonnelID", "Personnel", "PersonnelID")
                                    UpdateTableCol("WorkDayRecord", "WorkTimeGroupID", "WorkTimeGroup", "WorkTimeGroupID")
                                    UpdateTableCol("WorkMonthRecord", "PersonnelID", "Personnel", "PersonnelID")

                                End If 
                            End If

                        End If 

                    End If 
                End If 
            End If
        End If 
    End Sub

    ''' <summary>
    ''' Imports video clips, record images and card records in that order, because RecordImage
    ''' points at RecordAVIList and CardRecord.PictureID points at RecordImage.
    ''' </summary>
    Private Sub InputDoorCardRecord()

        TableTransform("RecordAVIList", "AVIID")
        AddTable(mDataSet, "RecordAVIList", "AVIID,Access_AVIID")

        If mTransform Then

            TableTransform("RecordImage", "RecordImageID")
            AddTable(mDataSet, "RecordImage", "RecordImageID,Access_RecordImageID")
            UpdateTableCol("RecordImage", "AVIID", "RecordAVIList", "AVIID")

            If mTransform Then
                TableTransform("CardRecord", "CardRecordID")
                UpdateTableCol("CardRecord", "EquptID", "Equipment", "EquptID")
                UpdateTableCol("CardRecord", "PictureID", "RecordImage", "RecordImageID")
                UpdateTableCol("CardRecord", "PersonnelID", "Personnel", "PersonnelID")
            End If 

        End If 
    End Sub

    ''' <summary>
    ''' Imports locations, equipment and the tables that point at a door or location, then the
    ''' optional area and multi-verify tables. Location is a default table: SQL Server row 1 is kept
    ''' and overwritten from the Access row with key 1, and the other rows are appended.
    ''' </summary>
    Private Sub InputDoorData()

        TableTransform("Location", "LctnID", True)
        AddTable(mDataSet, "Location", "LctnID,Access_LctnID")
        ' ParentID points into Location itself, so it is remapped from the in-memory pairs. For
        ' example, an Access location with parent 3, where location 3 became 15, gets ParentID 15.
        ' The kept row 1 carries Access key 1, so a parent of 1 stays 1.
        UpdateTableCol("Location", "ParentID", mDataSet.Tables("Location"), "LctnID", "Access_LctnID")

        If mTransform Then
            TableTransform("Equipment", "EquptID")
            AddTable(mDataSet, "Equipment", "EquptID,Access_EquptID")
            UpdateTableCol("Equipment", "LctnID", "Location", "LctnID")
            If mTransform Then
                TableTransform("EmplOfEqupt", "EmplOfEquptID")
                TableTransform({"UserDoor", "UserLctn"})
                UpdateTableCol("EmplOfEqupt", "PersonnelID", "Personnel", "PersonnelID")
                UpdateTableCol("EmplOfEqupt", "EquptID", "Equipment", "EquptID")
                If mTransform Then
                    UpdateTableCol("UserDoor", "UserID", "UserList", "UserID")
                    UpdateTableCol("UserDoor", "EquptID", "Equipment", "EquptID")
                    UpdateTableCol("UserLctn", "UserID", "UserList", "UserID")
                    UpdateTableCol("UserLctn", "LctnID", "Location", "LctnID")

                    ' These tables are copied by column name; only those with an EquptID or
                    ' PersonnelID column are remapped below.
                    Dim sTable() As String = {"TimePiece", "PasswordList", "Holiday", "VideoChunnel", "DeleteCardList", "DoorReaderList", "MuchCardGroup", "MuchCardGroupEx"}
                    TableTransform(sTable)
                    UpdateTableCol("PasswordList", "EquptID", "Equipment", "EquptID")
                    UpdateTableCol("VideoChunnel", "EquptID", "Equipment", "EquptID")
                    UpdateTableCol("DeleteCardList", "EquptID", "Equipment", "EquptID")
                    UpdateTableCol("DoorReaderList", "EquptID", "Equipment", "EquptID")
                    UpdateTableCol("MuchCardGroup", "EquptID", "Equipment", "EquptID")
                    UpdateTableCol("MuchCardGroup", "PersonnelID", "Personnel", "PersonnelID")
                    UpdateTableCol("MuchCardGroupEx", "EquptID", "Equipment", "EquptID")
                    UpdateTableCol("MuchCardGroupEx", "PersonnelID", "Personnel", "PersonnelID")

                    If mTransform Then
                        TableTransform("MapWatch", "MapID")
                        AddTable(mDataSet, "MapWatch", "MapID,Access_MapID")
                        ' MapImage holds a PicImage key, and PicImage was imported by InputEmpl.
                        UpdateTableCol("MapWatch", "MapImage", "PicImage", "PictureID")
                        TableTransform({"MapWatchEqupt"})
                        UpdateTableCol("MapWatchEqupt", "EquptID", "Equipment", "EquptID")
                        UpdateTableCol("MapWatchEqupt", "MapID", "MapWatch", "MapID")

                        If mTransform Then
                            TableTransform("LEDChunnel", "LEDChunnelID")
                            AddTable(mDataSet, "LEDChunnel", "LEDChunnelID,Access_LEDChunnelID")

                            TableTransform({"LEDChunnelEqupt", "LEDLeaf", "LEDLeafRow"})

                            UpdateTableCol("LEDChunnelEqupt", "EquptID", "Equipment", "EquptID")
                            UpdateTableCol("LEDChunnelEqupt", "LEDChunnelID", "LEDChunnel", "LEDChunnelID")
                            UpdateTableCol("LEDLeaf", "LEDChunnelID", "LEDChunnel", "LEDChunnelID")
                            UpdateTableCol("LEDLeafRow", "LEDChunnelID", "LEDChunnel", "LEDChunnelID")

                            ' LEDSubordinate points at LEDChunnel, so it is imported after the
                            ' LEDChunnel import and AddTable.
                            TableTransform("LEDSubordinate", "LEDSubID")
                            UpdateTableCol("LEDSubordinate", "LEDChunnelID", "LEDChunnel", "LEDChunnelID")

                            If mTransform Then


                                ' The area and multi-verify tables are imported only when SQL
                                ' Server has them. CheckTable decides by whether a Select Top 1 on
                                ' the table succeeds.
                                If CheckTable(mDBSQL.CreateCommand(), "AreaList") Then

                                    TableTransform("AreaList", "AreaID")
                                    AddTable(mDataSet, "AreaList", "AreaID,Access_AreaID")
                                    TableTransform({"AreaListOfDoor", "AreaListOfEmpl"})
                                    UpdateTableCol("AreaListOfDoor", "EquptID", "Equipment", "EquptID")
                                    UpdateTableCol("AreaListOfDoor", "AreaID", "AreaList", "AreaID")
                                    UpdateTableCol("AreaListOfEmpl", "AreaID", "AreaList", "AreaID")
                                    UpdateTableCol("AreaListOfEmpl", "PersonnelID", "Personnel", "PersonnelID")
                                    ' EntryDoorID and LeaveDoorID are door keys as well, so they
                                    ' are mapped through Equipment.Access_EquptID.
                                    UpdateTableCol("AreaListOfEmpl", "EntryDoorID", "Equipment", "EquptID")
                                    UpdateTableCol("AreaListOfEmpl", "LeaveDoorID", "Equipment", "EquptID")

                                End If

                                If CheckTable(mDBSQL.CreateCommand(), "MultiVerify") Then

                                    TableTransform("MultiVerify", "VerifyID")
                                    AddTable(mDataSet, "MultiVerify", "VerifyID,Access_VerifyID")
                                    UpdateTableCol("MultiVerify", "DoorID", "Equipment", "EquptID")
                                    UpdateTableCol("MultiVerify", "ExtendDoor", "Equipment", "EquptID")

                                    TableTransform("Multi_GroupEmpl", "GroupEmplID")
                                    AddTable(mDataSet, "Multi_GroupEmpl", "GroupEmplID,Access_GroupEmplID")

                                    TableTransform("Multi_GroupAdmin", "GroupAdminID")
                                    AddTable(mDataSet, "Multi_GroupAdmin", "GroupAdminID,Access_GroupAdminID")

                                    TableTransform({"MultiVerify_GroupEmpl", "Multi_GroupEmplList", "MultiVerify_GroupAdmin", "Multi_GroupAdminList"})

                                    UpdateTableCol("MultiVerify_GroupEmpl", "VerifyID", "MultiVerify", "VerifyID")
                                    UpdateTableCol("MultiVerify_GroupEmpl", "GroupEmplID", "Multi_GroupEmpl", "GroupEmplID")
                                    UpdateTableCol("Multi_GroupEmplList", "GroupEmplID", "Multi_GroupEmpl", "GroupEmplID")
                                    UpdateTableCol("Multi_GroupEmplList", "PersonnelID", "Personnel", "PersonnelID")
                                    UpdateTableCol("MultiVerify_GroupAdmin", "VerifyID", "MultiVerify", "VerifyID")
                                    UpdateTableCol("MultiVerify_GroupAdmin", "GroupAdminID", "Multi_GroupAdmin", "GroupAdminID")
                                    UpdateTableCol("Multi_GroupAdminList", "GroupAdminID", "Multi_GroupAdmin", "GroupAdminID")
                                    UpdateTableCol("Multi_GroupAdminList", "PersonnelID", "Personnel", "PersonnelID")
                                    ' A stop at this point also skips the AreaCheckInOut and
                                    ' AreaLockInteraction section below.
                                    If mTransform = False Then
                                        Exit Sub
                                    End If
                                End If

                                ' AreaCheckInOut and AreaLockInteraction each get their own
                                ' Access_AreaID column, so their door lists are matched against
                                ' these tables rather than AreaList.
                                TableTransform("AreaCheckInOut", "AreaID")
                                TableTransform("AreaLockInteraction", "AreaID")
                                TableTransform({"AreaCheckInOutDoorList", "AreaLockInteractionDoorList"})
                                UpdateTableCol("AreaCheckInOutDoorList", "AreaID", "AreaCheckInOut", "AreaID")
                                UpdateTableCol("AreaLockInteractionDoorList", "AreaID", "AreaLockInteraction", "AreaID")
                                UpdateTableCol("AreaLockInteractionDoorList", "EquptID", "Equipment", "EquptID")
                                UpdateTableCol("AreaCheckInOutDoorList", "EquptID", "Equipment", "EquptID")

                            End If 

                        End If 

                    End If 

                End If 

            End If

        End If 

    End Sub

    ''' <summary>
    ''' Copies the offline-door IC card tables and maps their person, door and location keys. It
    ''' runs after InputDoorData and InputEmpl so that the Access_ columns it reads exist.
    ''' </summary>
    Private Sub InputOfflineDoor()

        TableTransform({"EmplICCardInfo", "EmplOfEqupt_IC", "EmplOfLctn_IC", "OfflineAddrTable"})
        UpdateTableCol("EmplICCardInfo", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("EmplICCardInfo", "LctnID", "Location", "LctnID")

        UpdateTableCol("EmplOfEqupt_IC", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("EmplOfEqupt_IC", "EquptID", "Equipment", "EquptID")

        UpdateTableCol("EmplOfLctn_IC", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("EmplOfLctn_IC", "LctnID", "Location", "LctnID")
    End Sub

    ''' <summary>
    ''' Equipment_FP is a keyed table of its own, so FPUpload.EquptID is matched against
    ''' Equipment_FP.Access_EquptID rather than Equipment.
    ''' </summary>
    Private Sub InputFPEqupt()


        TableTransform("Equipment_FP", "EquptID")
        TableTransform({"FPEmpl", "FPRegList", "FPList", "FPUpload"})
        UpdateTableCol("FPEmpl", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("FPUpload", "EquptID", "Equipment_FP", "EquptID")
    End Sub
    ''' <summary>
    ''' Imports the lookup types and Corporation, then Department, PicImage and Personnel as keyed
    ''' tables, then cards and extensions. Department parents are remapped from mDataSet because
    ''' they point into Department itself.
    ''' </summary>
    Private Sub InputEmpl()
        Dim sTable() As String = {"NationType", "JobType", "CountryType", "NativePlaceType", "IdentityCardType", "StudyType", "DegreeType", "TechnicalType", "FaithType"}

        TableTransform(sTable)

        If mTransform Then

            sTable = {"Corporation"}
            TableTransform(sTable)
            If mTransform = False Then
                Exit Sub
            End If

            ' Department is a default table: SQL Server row 1 is kept and updated from Access row
            ' 1, so references to department 1 stay valid.
            TableTransform("Department", "DeptID", True)
            AddTable(mDataSet, "Department", "DeptID,Access_DeptID")
            UpdateTableCol("Department", "ParentID", mDataSet.Tables("Department"), "DeptID", "Access_DeptID")

            If mTransform Then

                TableTransform("PicImage", "PictureID")
                AddTable(mDataSet, "PicImage", "PictureID,Access_PictureID")

                If mTransform Then

                    ' Personnel's DepartmentID and PImage are remapped before its own AddTable.
                    ' AddTable only reads the key columns, so the order does not change what it
                    ' loads.
                    TableTransform("Personnel", "PersonnelID")
                    UpdateTableCol("Personnel", "DepartmentID", "Department", "DeptID")
                    UpdateTableCol("Personnel", "PImage", "PicImage", "PictureID")
                    AddTable(mDataSet, "Personnel", "PersonnelID,Access_PersonnelID")

                    If mTransform Then
                        TableTransform({"CardList"})
                        UpdateTableCol("CardList", "PersonnelID", "Personnel", "PersonnelID")

                        If mTransform Then
                            TableTransform({"PersonnelExtend", "UserDept"})
                            UpdateTableCol("PersonnelExtend", "PersonnelID", "Personnel", "PersonnelID")

                            ' UserDept depends on UserList, imported by InputUserInfo.
                            UpdateTableCol("UserDept", "UserID", "UserList", "UserID")
                            UpdateTableCol("UserDept", "DeptID", "Department", "DeptID")

                            ' The fingerprint tables are copied only when SQL Server has
                            ' FingerprintUser, and neither table has a key remapped.
                            If CheckTable(mDBSQL.CreateCommand(), "FingerprintUser") Then
                                TableTransform({"FingerprintUser", "FingerprintInfo"})
                            End If


                        End If

                    End If
                End If
            End If
        End If 
    End Sub

    ''' <summary>
    ''' Imports UserList as a default table that keeps row 1, then UserLog with its user keys
    ''' remapped, then SystemInfo.
    ''' </summary>
    Private Sub InputUserInfo()
        TableTransform("UserList", "UserID", True)
        AddTable(mDataSet, "UserList", "UserID,Access_UserID")
        If mTransform Then
            TableTransform({"UserLog"})
            UpdateTableCol("UserLog", "UserID", "UserList", "UserID")
            If mTransform Then
                ' SystemInfo is copied together with the SystemValueByte column that CheckDBVer
                ' added. SystemValue is then rebuilt in SQL Server from those bytes cast to
                ' nchar(200), and DeleteTmpCol later drops SystemValueByte.
                TableTransform({"SystemInfo"})

                Dim sTxt As String

                sTxt = "Update [SystemInfo] Set [SystemValue]=cast([SystemValueByte] As nchar(200))"
                Dim oTestVerCmd As New SqlCommand(sTxt, mDBSQL)
                oTestVerCmd.ExecuteNonQuery()
            End If
        End If 
    End Sub

    '==== 基础函数

    ''' <summary>
    ''' 添加一张表到数据集
    ''' </summary>
    ''' <param name="oDataSet">数据集</param>
    ''' <param name="sTableName">表名</param>
    ''' <remarks>2015 10 10 add</remarks>
    Private Sub AddTable(oDataSet As DataSet, sTableName As String)
        ' Fills a DataTable named after the SQL Server table with all of its rows, so later code
        ' can find it through oDataSet.Tables.
        Dim scmdA As SqlCommand
        scmdA = mDBSQL.CreateCommand()
        scmdA.CommandText = "Select * From " & sTableName

        Dim da As SqlDataAdapter
        da = New SqlDataAdapter(scmdA)

        da.Fill(oDataSet, sTableName)

    End Sub

    ''' <summary>
    ''' 添加表到数据集，只添加主键及已添加的关联名列
    ''' </summary>
    ''' <param name="oDataSet">数据集</param>
    ''' <param name="sTableName">表名</param>
    ''' <param name="sColsList">字段列表</param>
    ''' <remarks>2015 10 10 add</remarks>
    Private Sub AddTable(oDataSet As DataSet, sTableName As String, sColsList As String)
        ' Loads only the listed columns, such as the new key and its Access_ copy, after
        ' TableTransform has filled the table. The column list is inserted into the SQL exactly as
        ' written.
        Dim scmdA As SqlCommand
        scmdA = mDBSQL.CreateCommand()
        scmdA.CommandText = "Select " & sColsList & " From " & sTableName

        Dim da As SqlDataAdapter
        da = New SqlDataAdapter(scmdA)

        da.Fill(oDataSet, sTableName)

    End Sub

    ''' <summary>
    ''' Probes for a column by running Select Top 1 on it. Any exception, including a missing table,
    ''' counts as absent, so False can also mean the table is missing.
    ''' </summary>
    Private Function CheckTableCol(oCmd As OleDbCommand, sTableName As String, sColName As String) As Boolean
        Dim sCmdText As String
        sCmdText = "Select Top 1 " & sColName & " From " & sTableName & " "
        oCmd.CommandText = sCmdText
        Try
            oCmd.ExecuteScalar()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The same probe for SQL Server. It overwrites the CommandText of the command passed in, so
    ''' callers set their own text afterwards.
    ''' </summary>
    Private Function CheckTableCol(oCmd As SqlCommand, sTableName As String, sColName As String) As Boolean
        Dim sCmdText As String
        sCmdText = "Select Top 1 " & sColName & " From " & sTableName
        oCmd.CommandText = sCmdText
        Try
            oCmd.ExecuteScalar()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 检测SQL server 服务器中表是否存在
    ''' </summary>
    ''' <param name="oCmd"></param>
    ''' <param name="sTableName"></param>
    ''' <returns></returns>
    ''' <remarks>2015 9 14 add</remarks>
    Private Function CheckTable(oCmd As SqlCommand, sTableName As String) As Boolean
        ' Reports a table as present when a Select Top 1 * on it runs without an exception.
        Dim sCmdText As String
        sCmdText = "Select Top 1 * From " & sTableName
        oCmd.CommandText = sCmdText
        Try
            oCmd.ExecuteScalar()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites a foreign-key column in the target from old Access keys to new SQL Server keys in a
    ''' single UPDATE, matching target values against the source table's Access_&lt;SourceCol&gt;
    ''' column. For example, a Personnel row with new PersonnelID 40 and Access_PersonnelID 8 turns
    ''' CardList.PersonnelID 8 into 40.
    ''' </summary>
    Private Sub UpdateTableCol(sTargetTableName As String, sTargetCol As String, sSourceTableName As String, sSourceCol As String)

        Dim oCmdSQL As SqlCommand = mDBSQL.CreateCommand()

        Dim sLog As String = String.Empty

        Dim oSw As New Stopwatch

        sLog = "更新表：[" & sTargetTableName & "] 中字段 [" & sTargetCol & "]"

        SetTip(sLog)
        '导入内容
        '检测是否有字段新建了没清除掉，没有就新建
        oCmdSQL.CommandTimeout = 500
        ' A TmpFlag column left over from an earlier run is reset to 0; otherwise the column is
        ' added. Any failure here is taken to mean the target table is missing, and the remap is
        ' skipped.
        Try
            If CheckTableCol(oCmdSQL, sTargetTableName, "TmpFlag") Then
                oCmdSQL.CommandText = "Update " & sTargetTableName & " Set TmpFlag = 0"
                oCmdSQL.ExecuteNonQuery()
            Else
                oCmdSQL.CommandText = "ALTER TABLE [" & sTargetTableName & "] ADD [TmpFlag] [bit] NOT NULL DEFAULT 0 "
                oCmdSQL.ExecuteNonQuery()
            End If

        Catch ex As Exception
            AddLog(sLog & "失败，因为表不存在！")
            Exit Sub
        End Try


        Dim sSql As String
        sSql = String.Empty
        ' These are text placeholders, not SQL parameters. Access_@SourceCol becomes, for example,
        ' Access_PersonnelID, the column TableTransform added to the source table.
        sSql = "Update @TargetTableName Set @TargetTableName.@TargetCol = (select @SourceTableName.@SourceCol from @SourceTableName where @TargetTableName.@TargetCol=@SourceTableName.Access_@SourceCol) ,@TargetTableName.[TmpFlag]=1  "
        ' The where clause skips values of zero or less and rows whose old key has no match. Those
        ' rows keep their value instead of receiving null from the subquery.
        sSql = sSql & "where @TargetTableName.@TargetCol>0 and @TargetTableName.[TmpFlag] =0 and " _
            & "(select @SourceTableName.@SourceCol from @SourceTableName where @TargetTableName.@TargetCol=@SourceTableName.Access_@SourceCol) >0"
        sSql = sSql.Replace("@TargetTableName", sTargetTableName)
        sSql = sSql.Replace("@TargetCol", sTargetCol)
        sSql = sSql.Replace("@SourceTableName", sSourceTableName)
        sSql = sSql.Replace("@SourceCol", sSourceCol)

        oSw.Start()
        oCmdSQL.CommandText = sSql
        oCmdSQL.ExecuteNonQuery()
        oSw.Stop()
        Dim span As TimeSpan = oSw.Elapsed
        sLog = sLog & "命令执行完毕：" & [String].Format("{0:00}:{1:00}.{2:00}", span.Minutes, span.Seconds, span.Milliseconds / 10)

        '删除临时字段
        oCmdSQL.CommandText = "select a.name from sysobjects a left join syscomments b on a.id = b.id where a.parent_obj= object_id('" & sTargetTableName & "') and a.name like '%Tmp%' "
        ' The default constraint created with TmpFlag has a generated name that contains part of
        ' the column name, so it is found with the '%Tmp%' pattern among objects owned by the
        ' table. SQL Server will not drop a column while a default is bound to it, so the
        ' constraint is dropped first.
        Dim sDefault As String
        sDefault = CType(oCmdSQL.ExecuteScalar(), String)
        If sDefault.Length > 0 Then
            oCmdSQL.CommandText = "ALTER TABLE [" & sTargetTableName & "] DROP " & sDefault
            oCmdSQL.ExecuteNonQuery()
        End If

        ' Dropping TmpFlag returns the target table to its original set of columns.
        oCmdSQL.CommandText = "ALTER TABLE [" & sTargetTableName & "] DROP COLUMN [TmpFlag] "
        oCmdSQL.ExecuteNonQuery()
        oCmdSQL = Nothing
        AddLog(sLog)
    End Sub

    ''' <summary>
    ''' 转换其中的字段，用于有些ID不是以AccessID为关联名的。
    ''' </summary>
    ''' <param name="sTargetTableName">目标表名</param>
    ''' <param name="sTargetCol">目标列名</param>
    ''' <param name="oSourceTable">原表</param>
    ''' <param name="sSourceCol">原表字段更新到目标表的字段值</param>
    ''' <param name="sSourceCompare">原表比较字段的值，判断目标表中的字段值应更新为哪个值。</param>
    ''' <remarks></remarks>
    Private Sub UpdateTableCol(sTargetTableName As String, sTargetCol As String, oSourceTable As DataTable, sSourceCol As String, sSourceCompare As String)
        ' Remaps a column from an in-memory table of key pairs, sending one parameterized UPDATE
        ' per pair. It is used where the column points into its own table.
        Dim oCmdSQL As SqlCommand = mDBSQL.CreateCommand()
        Dim oRow As DataRow

        Dim sLog As String = String.Empty

        Dim oSw As New Stopwatch
        oSw.Start()
        sLog = "更新表：[" & sTargetTableName & "] 中字段 [" & sTargetCol & "]，需循环数:" & oSourceTable.Rows.Count

        SetTip(sLog)
        '导入内容
        '检测是否有字段新建了没清除掉，没有就新建
        oCmdSQL.CommandTimeout = 500

        If CheckTableCol(oCmdSQL, sTargetTableName, "TmpFlag") Then
            oCmdSQL.CommandText = "Update " & sTargetTableName & " Set TmpFlag = 0"
            oCmdSQL.ExecuteNonQuery()
        Else
            oCmdSQL.CommandText = "ALTER TABLE [" & sTargetTableName & "] ADD [TmpFlag] [bit] NOT NULL DEFAULT 0 "
            oCmdSQL.ExecuteNonQuery()
        End If

        Dim sSql As String
        sSql = String.Empty

        Dim span As TimeSpan
        Dim oTrans As SqlTransaction

        Dim iColIDIndex As Integer
        Dim iColCompareIndex As Integer
        oTrans = Nothing
        iColIDIndex = oSourceTable.Columns.IndexOf(sSourceCol)
        iColCompareIndex = oSourceTable.Columns.IndexOf(sSourceCompare)
        ' All the row updates share one transaction, which is committed after the loop.
        oTrans = mDBSQL.BeginTransaction()
        oCmdSQL.Transaction = oTrans

        ' TmpFlag = 0 in the where clause stops a row from being changed twice when a new key
        ' equals a later old key. If pair (new 12, old 5) sets a row from 5 to 12, a later pair
        ' (new 20, old 12) would otherwise move that row on to 20.
        oCmdSQL.CommandText = "Update [" & sTargetTableName & "] Set [" & sTargetCol & "] =@TargetCol,TmpFlag = 1 Where  [" & sTargetCol & "] = @SourceCompare And TmpFlag =0 "
        oCmdSQL.Parameters.Add("@TargetCol", SqlDbType.Int)
        oCmdSQL.Parameters.Add("@SourceCompare", SqlDbType.Int)

        Dim i As Integer
        ' Each pair supplies the new key and the Access key as the two parameters, so a source
        ' table of N rows sends N statements.
        For i = 0 To oSourceTable.Rows.Count - 1
            oRow = oSourceTable.Rows(i)
            oCmdSQL.Parameters(0).Value = oRow.Item(iColIDIndex)
            oCmdSQL.Parameters(1).Value = oRow.Item(iColCompareIndex)
            oCmdSQL.ExecuteNonQuery()
        Next
        oSw.Stop()
        oSw.Start()
        oTrans.Commit()
        oCmdSQL = Nothing
        oCmdSQL = mDBSQL.CreateCommand()
        oSw.Stop()
        span = oSw.Elapsed
        sLog = sLog & "命令执行完毕：" & [String].Format("{0:00}:{1:00}.{2:00}", span.Minutes, span.Seconds, span.Milliseconds / 10)

        '删除临时字段
        oCmdSQL.CommandText = "select a.name from sysobjects a left join syscomments b on a.id = b.id where a.parent_obj= object_id('" & sTargetTableName & "') and a.name like '%Tmp%' "
        Dim sDefault As String
        sDefault = CType(oCmdSQL.ExecuteScalar(), String)
        If sDefault.Length > 0 Then
            oCmdSQL.CommandText = "ALTER TABLE [" & sTargetTableName & "] DROP " & sDefault
            oCmdSQL.ExecuteNonQuery()
        End If

        oCmdSQL.CommandText = "ALTER TABLE [" & sTargetTableName & "] DROP COLUMN [TmpFlag] "
        oCmdSQL.ExecuteNonQuery()
        oCmdSQL = Nothing
        AddLog(sLog)
    End Sub

    ''' <summary>
    ''' Replaces a keyed SQL Server table with the Access rows. It deletes the existing rows and
    ''' adds an Access_&lt;key&gt; int column. While copying, it sets the key of each new row to 0
    ''' and puts the Access key in Access_&lt;key&gt;, then bulk copies the rows. With
    ''' bDefaultTable, the SQL Server row with key 1 is kept and updated in place instead of being
    ''' reinserted.
    ''' </summary>
    Private Sub TableTransform(sTableName As String, sIDName As String, Optional bDefaultTable As Boolean = False)

        Dim oCmdSQL As SqlCommand = mDBSQL.CreateCommand()
        Dim oCmdDB As OleDbCommand = mDBAccess.CreateCommand()

        oCmdSQL.CommandTimeout = 500

        Dim sAccessIDName As String = "Access_" & sIDName

        '清除可能存在的数据
        If bDefaultTable = False Then
            ' Default tables keep key 1 so that existing references to that row survive.
            oCmdSQL.CommandText = "Delete From " & sTableName
        Else
            oCmdSQL.CommandText = "Delete From " & sTableName & " Where " & sIDName & " <> 1"
        End If

        ' The delete doubles as an existence test: if it fails, the table is taken to be absent in
        ' SQL Server and the import is skipped.
        Try
            oCmdSQL.ExecuteNonQuery()
        Catch ex As Exception
            AddLog("数据表[" & sTableName & "]不存在，跳过！")
            Exit Sub
        End Try

        '检测可能需要的字段是否有已添加
        If CheckTableCol(oCmdDB, sTableName, sIDName) Then
            If CheckTableCol(oCmdSQL, sTableName, sAccessIDName) = False Then
                oCmdSQL.CommandText = "ALTER TABLE [" & sTableName & "] ADD [" & sAccessIDName & "] [int]"
                oCmdSQL.ExecuteNonQuery()
                If bDefaultTable Then
                    oCmdSQL.CommandText = "Update " & sTableName & " Set " & sAccessIDName & " = " & sIDName
                End If
            End If

        Else
            ' Without a key column in Access there is nothing to remap against, so no Access_
            ' column is used and the table is imported as an ordinary one.
            bDefaultTable = False
            sAccessIDName = String.Empty

        End If

        oCmdSQL = Nothing
        oCmdDB = mDBAccess.CreateCommand()

        Dim scmdA As SqlCommand
        Dim sda As SqlDataAdapter
        Dim dbtCheck As DataSet
        Dim tableSource As DataTable
        Dim iColDBIDIndex() As Integer
        Dim oDBReader As OleDbDataReader
        Dim rowSource As DataRow
        Dim iSourceCount As Integer
        Dim sLog As String
        Dim oSw As Stopwatch
        Dim sColName As String

        scmdA = mDBSQL.CreateCommand()
        dbtCheck = New DataSet

        If bDefaultTable Then
            ' The SQL Server fill supplies the exact column schema for the bulk copy. After the
            ' delete it holds no rows, or only row 1 for a default table.
            scmdA.CommandText = "Select * From " & sTableName & " Where " & sIDName & " = 1"
        Else
            scmdA.CommandText = "Select * From " & sTableName
        End If
        sda = New SqlDataAdapter(scmdA)

        ' The command builder lets sda.Update write the edited row 1 back as an UPDATE.
        Dim scbCheck As SqlCommandBuilder = New SqlCommandBuilder(sda)
        sda.Fill(dbtCheck, sTableName)

        tableSource = dbtCheck.Tables(sTableName)

        ReDim iColDBIDIndex(tableSource.Columns.Count - 1)

        '记录时间
        oSw = New Stopwatch
        oSw.Start()

        oCmdDB.CommandText = "Select Count(*) as C1 From " & sTableName
        iSourceCount = CType(oCmdDB.ExecuteScalar(), Integer)
        sLog = "正在导入表：" & sTableName & ",需要处理的行数：" & iSourceCount & "。 "
        SetTip(sLog)
        ' An empty Access table ends the import after the delete, leaving the SQL Server table
        ' empty apart from a kept row 1.
        If iSourceCount = 0 Then
            sLog = sLog & "无需导入数据。"
            AddLog(sLog)
            Exit Sub
        End If

        If bDefaultTable Then
            oCmdDB.CommandText = "Select * From " & sTableName & " Where " & sIDName & " = 1"
        Else
            oCmdDB.CommandText = "Select * From " & sTableName
        End If

        oDBReader = oCmdDB.ExecuteReader()

        Dim j As Integer
        ' Maps each SQL Server column to an Access column ordinal. The key gets -1 so that new
        ' rows carry 0, and Access_<key> reads the Access key. Every other column must exist in
        ' Access under the same name, or GetOrdinal throws.
        For j = 0 To tableSource.Columns.Count - 1
            sColName = tableSource.Columns(j).ColumnName
            If sColName = sIDName Then
                iColDBIDIndex(j) = -1
            ElseIf sColName = sAccessIDName Then
                iColDBIDIndex(j) = oDBReader.GetOrdinal(sIDName)
            Else
                iColDBIDIndex(j) = oDBReader.GetOrdinal(sColName)
            End If
        Next

        If bDefaultTable Then

            ' The Access row with key 1 overwrites every column of SQL Server row 1 except the
            ' key. Its Access_<key> therefore becomes 1, and later remaps map 1 to 1.
            If oDBReader.Read Then
                Dim rowArray() As DataRow
                rowArray = tableSource.Select(sIDName & " = 1")
                If rowArray.Count > 0 Then
                    Dim i As Integer
                    For i = 0 To tableSource.Columns.Count - 1
                        If iColDBIDIndex(i) >= 0 Then
                            rowArray(0).Item(i) = oDBReader.Item(iColDBIDIndex(i))
                        End If
                    Next
                End If
            End If
            oDBReader.Close()
            oDBReader = Nothing
            ' The change to row 1 is written to SQL Server before any other row is inserted.
            sda.Update(dbtCheck, sTableName)

            ' Only rows other than key 1 remain to be appended, and their count decides whether
            ' the import continues.
            oCmdDB.CommandText = "Select Count(*) as C1 From " & sTableName & " Where " & sIDName & " <> 1"
            iSourceCount = CType(oCmdDB.ExecuteScalar(), Integer)

            If iSourceCount = 0 Then
                sLog = sLog & "无需导入数据。"
                AddLog(sLog)
                Exit Sub
            End If

            oCmdDB.CommandText = "Select * From " & sTableName & " Where " & sIDName & " <> 1"
            oDBReader = oCmdDB.ExecuteReader()

            sda = Nothing
            ' The table is removed from the DataSet and refilled with the key-not-1 filter. After
            ' the delete this yields an empty table with the same schema, so the bulk copy does
            ' not resend row 1.
            dbtCheck.Tables.Remove(sTableName)
            scmdA.CommandText = "Select * From " & sTableName & " Where " & sIDName & " <> 1"
            sda = New SqlDataAdapter(scmdA)
            scbCheck = New SqlCommandBuilder(sda)
            sda.Fill(dbtCheck, sTableName)
            tableSource = dbtCheck.Tables(sTableName)
        End If

        oSw.Stop()
        Dim span As TimeSpan = oSw.Elapsed
        oSw.Start()

        ' Each Access row becomes a new DataRow with its key set to 0 and its other columns copied
        ' through the ordinal map.
        Do While oDBReader.Read
            rowSource = tableSource.NewRow()
            Dim i As Integer
            For i = 0 To tableSource.Columns.Count - 1
                If iColDBIDIndex(i) >= 0 Then
                    rowSource.Item(i) = oDBReader.Item(iColDBIDIndex(i))
                Else
                    rowSource.Item(i) = 0
                End If
            Next
            tableSource.Rows.Add(rowSource)
            rowSource = Nothing
        Loop
        oDBReader.Close()
        oDBReader = Nothing
        tableSource = Nothing
        oSw.Stop()
        span = oSw.Elapsed
        oSw.Start()
        ' The bulk copy runs on a separate connection built from the form fields. Columns map by
        ' ordinal, and they match because the DataTable schema came from the destination table. No
        ' KeepIdentity option is given, so if the key is an identity column SQL Server assigns the
        ' new value.
        Using oSQLConnect As SqlConnection = New SqlConnection(GetSQLServerConnectString())
            oSQLConnect.Open()
            Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(oSQLConnect)
                bulkCopy.DestinationTableName = "dbo." & sTableName
                Try
                    ' A failed bulk copy is logged and stops the migration, as the stop button
                    ' does, so no later step runs on the missing rows.
                    bulkCopy.WriteToServer(dbtCheck.Tables(sTableName))
                Catch ex As System.Exception
                    AddLog(sLog & "导入数据库失败：" & ex.Message)
                    mTransform = False
                    Exit Sub
                End Try
            End Using
        End Using

        oSw.Stop()
        span = oSw.Elapsed
        sLog = sLog & "导入数据库完毕:" & [String].Format("{0:00}:{1:00}.{2:00}", span.Minutes, span.Seconds, span.Milliseconds / 10) & "，"
        AddLog(sLog)
        dbtCheck.Dispose()
        dbtCheck = Nothing
        sda = Nothing
    End Sub

    '表格转换
    Private Function TableTransform(oDBName() As String) As DataSet
        ' Copies unkeyed tables without changing them: it deletes each SQL Server table's rows,
        ' then reads every Access row of each remaining table and bulk copies it with all values,
        ' any key column included, unchanged. Names of tables whose delete fails are blanked in
        ' the caller's array so the second loop skips them.
        Dim i As Integer
        Dim oCmd As SqlCommand = mDBSQL.CreateCommand()
        '清除原内容
        For i = 0 To oDBName.Length - 1
            Try
                '  删除表中所有内容
                oCmd.CommandText = "Delete From " & oDBName(i)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                AddLog("表格：" & oDBName(i) & "不存在，跳过！")
                oDBName(i) = String.Empty
            End Try
            
        Next
        oCmd = Nothing
        Dim scmdA As SqlCommand
        Dim sda As SqlDataAdapter
        Dim dbtCheck As DataSet

        scmdA = mDBSQL.CreateCommand()
        dbtCheck = New DataSet

        Dim tableSource As DataTable
        Dim iColDBIDIndex() As Integer
        Dim oDBReader As OleDbDataReader
        Dim oCmdDB As OleDbCommand
        Dim rowSource As DataRow
        Dim iSourceCount As Integer
        Dim sLog As String
        Dim oSw As Stopwatch
        Dim span As TimeSpan

        oCmdDB = mDBAccess.CreateCommand()
        oSw = New Stopwatch
        scmdA.CommandTimeout = 500
        For i = 0 To oDBName.Length - 1
            If oDBName(i).Length > 0 Then
                '记录时间
                oSw.Reset()
                oSw.Start()

                '检测导入表中的行数
                oCmdDB.CommandText = "Select Count(*) as C1 From " & oDBName(i)
                iSourceCount = CType(oCmdDB.ExecuteScalar(), Integer)
                sLog = "正在导入表：" & oDBName(i) & "，需要处理的行数：" & iSourceCount & "。"
                SetTip(sLog)

                '没有行，下一步
                If iSourceCount = 0 Then
                    oSw.Stop()
                    span = oSw.Elapsed
                    sLog = sLog & "无需导入数据:" & [String].Format("{0:00}:{1:00}.{2:00}", span.Minutes, span.Seconds, span.Milliseconds / 10)
                Else
                    scmdA.CommandText = "Select * From " & oDBName(i)
                    sda = New SqlDataAdapter(scmdA)

                    Dim scbCheck As SqlCommandBuilder = New SqlCommandBuilder(sda)

                    ' The fill gives the destination schema with no rows, because the table was
                    ' just emptied.
                    sda.Fill(dbtCheck, oDBName(i))

                    tableSource = dbtCheck.Tables(oDBName(i))

                    ReDim iColDBIDIndex(tableSource.Columns.Count - 1)

                    oCmdDB.CommandText = "Select * From " & oDBName(i)
                    oDBReader = oCmdDB.ExecuteReader()


                    Dim j As Integer
                    For j = 0 To tableSource.Columns.Count - 1
                        ' Every SQL Server column must exist in the Access table under the same
                        ' name.
                        iColDBIDIndex(j) = oDBReader.GetOrdinal(tableSource.Columns(j).ColumnName)
                    Next

                    oSw.Stop()
                    span = oSw.Elapsed
                    oSw.Start()
                    Do While oDBReader.Read
                        rowSource = tableSource.NewRow()
                        Dim k As Integer
                        For k = 0 To tableSource.Columns.Count - 1
                            rowSource.Item(k) = oDBReader.Item(iColDBIDIndex(k))
                        Next
                        tableSource.Rows.Add(rowSource)
                        rowSource = Nothing
                    Loop
                    oDBReader.Close()
                    oDBReader = Nothing
                    tableSource = Nothing
                    oSw.Stop()
                    span = oSw.Elapsed
                    oSw.Start()

                    Using oSQLConnect As SqlConnection = New SqlConnection(GetSQLServerConnectString())
                        oSQLConnect.Open()
                        Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(oSQLConnect)
                            bulkCopy.DestinationTableName = "dbo." & oDBName(i)
                            Try
                                bulkCopy.WriteToServer(dbtCheck.Tables(oDBName(i)))

                            Catch ex As Exception
                                AddLog(sLog & "导入数据库失败：" & ex.Message)
                                mTransform = False
                                ' On failure mTransform is cleared, and the remaining tables in
                                ' the array are not imported.
                                Return dbtCheck
                            End Try
                        End Using
                    End Using
                    oSw.Stop()
                    span = oSw.Elapsed
                    sLog = sLog & "导入数据库完毕:" & [String].Format("{0:00}:{1:00}.{2:00}", span.Minutes, span.Seconds, span.Milliseconds / 10) & "。"
                    ' Removing the finished table frees its rows, so the DataSet holds at most one
                    ' table at a time.
                    dbtCheck.Tables.Remove(oDBName(i))
                End If 
                AddLog(sLog)
            End If 

        Next
        sda = Nothing
        Return dbtCheck
    End Function


    ''' <summary>
    ''' Reads the DataBaseVer row of SystemInfo from each database as raw bytes and compares the
    ''' decoded values. In each database that lacks it, a binary(200) SystemValueByte column is
    ''' first added and filled from SystemValue, and Access rows where that copy is null are
    ''' deleted. If neither database has a DataBaseVer row, both values stay 0 and the check passes.
    ''' </summary>
    Private Function CheckDBVer() As Boolean
        Dim sTxt As String

        Dim iSQLVer, iAccessVer As Integer

        sTxt = String.Empty
        Dim oDBCmd As OleDbCommand
        Dim oDBReader As OleDbDataReader

        oDBCmd = mDBAccess.CreateCommand()

        If CheckTableCol(oDBCmd, "SystemInfo", "SystemValueByte") = False Then

            sTxt = "ALTER TABLE [SystemInfo] ADD [SystemValueByte] binary(200)"
            oDBCmd.CommandText = sTxt
            oDBCmd.ExecuteNonQuery()

            sTxt = "Update  [SystemInfo] Set [SystemValueByte]=[SystemValue]"
            oDBCmd.CommandText = sTxt
            oDBCmd.ExecuteNonQuery()

            sTxt = "Delete from   [SystemInfo] where SystemValueByte is null"
            oDBCmd.CommandText = sTxt
            oDBCmd.ExecuteNonQuery()

        End If

        sTxt = "Select * from SystemInfo where SystemKey = 'DataBaseVer'"
        oDBCmd.CommandText = sTxt
        oDBReader = oDBCmd.ExecuteReader()

        Dim iValueIndex As Integer
        iValueIndex = oDBReader.GetOrdinal("SystemValueByte")
        If oDBReader.Read Then
            Dim bValue(400) As Byte
            Dim iLen As Integer
            ' GetBytes returns the number of bytes read, at most 399, and that count bounds the
            ' decode.
            iLen = oDBReader.GetBytes(iValueIndex, 0, bValue, 0, 399)
            iAccessVer = GetSystemInfo(bValue, iLen)
        End If
        oDBReader.Close()
        oDBReader = Nothing

        Dim oSQLCmd As SqlCommand


        oSQLCmd = mDBSQL.CreateCommand()

        If CheckTableCol(oSQLCmd, "SystemInfo", "SystemValueByte") = False Then

            sTxt = "ALTER TABLE [SystemInfo] ADD [SystemValueByte] binary(200)"
            oSQLCmd.CommandText = sTxt
            oSQLCmd.ExecuteNonQuery()

            sTxt = "Update  [SystemInfo] Set [SystemValueByte]=cast([SystemValue] as binary(200))"
            oSQLCmd.CommandText = sTxt
            oSQLCmd.ExecuteNonQuery()

        End If


        sTxt = "Select * from SystemInfo  where SystemKey = 'DataBaseVer'"
        oSQLCmd.CommandText = sTxt
        Dim oSQLReader As SqlDataReader
        oSQLReader = oSQLCmd.ExecuteReader()

        iValueIndex = oSQLReader.GetOrdinal("SystemValueByte")
        If oSQLReader.Read Then
            Dim bValue(400) As Byte
            Dim iLen As Integer
            iLen = oSQLReader.GetBytes(iValueIndex, 0, bValue, 0, 399)
            iSQLVer = GetSystemInfo(bValue, iLen)
        End If
        oSQLReader.Close()
        oSQLReader = Nothing

        Return iSQLVer = iAccessVer
    End Function

    ''' <summary>
    ''' Decodes a value only when the first byte is 0. It then takes one character per byte from
    ''' index 1 until it reaches a zero byte or index iMaxLen; any other first byte gives an empty
    ''' string.
    ''' </summary>
    Private Function GetSystemInfo(bValue() As Byte, iMaxLen As Integer) As String
        Dim sValue As String

        sValue = String.Empty
        If bValue(0) = 0 Then
            Dim i As Integer
            For i = 1 To iMaxLen
                If bValue(i) = 0 Then
                    Exit For
                End If
                sValue = sValue & Chr(bValue(i))
            Next
        End If
        Return sValue
    End Function
End Class
