Imports System.Data.SqlClient

''' <summary>
''' Copies the tables of an Access .mdb into an existing SQL Server database. Each keyed table is
''' bulk copied with its Access ID kept in an added Access_&lt;ID&gt; column, and the other tables
''' are copied as they are. Every foreign key column is then rewritten from the old Access ID to the
''' new SQL Server ID. The work runs on a thread started by BuTransform_Click, and all UI updates go
''' through Me.Invoke helpers.
''' </summary>
Public Class FrmDB
    ''' <summary>
    ''' Run flag shared by the UI thread and the worker. BuTransform_Click sets it before starting
    ''' TransformDB and clears it to ask for a stop. A failed bulk copy also clears it, and SetOver
    ''' resets it. TransformDB and the Input* methods test it between steps, and its value at the
    ''' end picks the finished or unfinished message.
    ''' </summary>
    Private mTransform As Boolean
    ''' <summary>
    ''' Source connection to the Access file. TransformDB creates and opens it on the worker thread,
    ''' every import helper reads Access data through it, and TransformDB closes it and sets it to
    ''' Nothing when the run ends.
    ''' </summary>
    Private mDBAccess As System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' Destination connection for the deletes, ALTER TABLE statements and ID remaps. It carries a
    ''' transaction only inside the DataTable overload of UpdateTableCol. Bulk copies open their own
    ''' connections instead.
    ''' </summary>
    Private mDBSQL As SqlClient.SqlConnection
    ''' <summary>
    ''' Holds the SQL Server snapshots that AddTable loads, one DataTable per keyed table under the
    ''' table's name. Of these, only the Location and Department snapshots are read again, by the
    ''' self-referencing remaps. Each run after the version check gets a new DataSet.
    ''' </summary>
    Private mDataSet As DataSet

    Private Sub RadWindow_CheckedChanged(sender As Object, e As EventArgs) Handles RadWindow.CheckedChanged
        ' Both handlers read RadWindow only, so whichever one fires gives the same result.
        ShowSQLUserPanel(Not RadWindow.Checked)
    End Sub

    Private Sub RadSQLUser_CheckedChanged(sender As Object, e As EventArgs) Handles RadSQLUser.CheckedChanged
        ShowSQLUserPanel(Not RadWindow.Checked)
    End Sub

    ''' <summary>
    ''' Shows the SQL login fields only for SQL Server authentication. While RadWindow is checked
    ''' they are hidden, and GetSQLServerConnectString ignores their contents.
    ''' </summary>
    Private Sub ShowSQLUserPanel(bShow As Boolean)
        LblDBUser.Visible = bShow
        TxtDBUser.Visible = bShow
        LblDBPassword.Visible = bShow
        TxtDBPassword.Visible = bShow
    End Sub

    ''' <summary>
    ''' Reads TxtAccessPath on every call, so the string follows the current text. SetLock makes
    ''' that box read-only during a run, which keeps the path TransformDB uses stable.
    ''' </summary>
    Private Function GetAccessConnectString() As String
        Dim oStrBuilder As OleDb.OleDbConnectionStringBuilder
        oStrBuilder = New OleDb.OleDbConnectionStringBuilder
        ' Jet 4.0 opens .mdb files and is available only to 32-bit processes.
        oStrBuilder("Provider") = "Microsoft.Jet.OLEDB.4.0"
        oStrBuilder("Data Source") = TxtAccessPath.Text
        ' Admin is Jet's default user account, and no password entry is added.
        oStrBuilder("User Id") = "Admin"
        GetAccessConnectString = oStrBuilder.ConnectionString
    End Function

    ''' <summary>
    ''' Builds a new string from the form fields on every call. TableTransform calls it again for
    ''' each bulk copy to open a second connection, so those connections get the same server,
    ''' database and login as mDBSQL while the fields stay locked.
    ''' </summary>
    Private Function GetSQLServerConnectString() As String
        Dim oStrBuilder As SqlClient.SqlConnectionStringBuilder
        oStrBuilder = New SqlClient.SqlConnectionStringBuilder
        ' The timeout is in seconds.
        oStrBuilder("Connect Timeout") = 10
        ' Accepts the "host,port" form used in the default text.
        oStrBuilder("server") = TxtSQLPath.Text
        oStrBuilder("database") = TxtDataBaseName.Text

        ' Windows authentication uses the account of the running process and sends no uid or
        ' password. Otherwise the typed SQL login is sent.
        If RadWindow.Checked Then
            oStrBuilder("Integrated Security") = "SSPI" '使用Windows账号验证
            oStrBuilder("Persist Security Info") = "true" '使用Windows账号验证
        Else
            oStrBuilder("uid") = TxtDBUser.Text
            oStrBuilder("password") = TxtDBPassword.Text
        End If
        GetSQLServerConnectString = oStrBuilder.ConnectionString
    End Function

    '连接数据库
    Private Sub ButConnect_Click(sender As Object, e As EventArgs) Handles ButConnect.Click
        ' Checks the Access side only: it opens the file, runs one count on CardList as a probe,
        ' and closes it again. The count is not displayed. Reaching the final message means both
        ' the open and the query worked.
        Dim iCount As Integer
        Dim oCmd As OleDb.OleDbCommand
        Dim oDBAccess As OleDb.OleDbConnection

        ' An empty path is rejected here, so no connection is attempted.
        If TxtAccessPath.Text.Length = 0 Then
            MsgBox("没有选择Access数据库！", MsgBoxStyle.Critical, "错误")
            Exit Sub
        End If

        Try
            oDBAccess = New OleDb.OleDbConnection(GetAccessConnectString)
            ' A failed open shows the exception text and returns. Nothing is left open because
            ' Open threw.
            oDBAccess.Open()
        Catch ex As Exception
            MsgBox("连接数据库失败！" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "错误")
            Exit Sub
        End Try
        oCmd = oDBAccess.CreateCommand
        ' The count on CardList only succeeds if the file has that table; a file without it throws
        ' here.
        oCmd.CommandText = "Select count(*) from CardList"
        ' Finally closes the connection whether the count succeeds or throws.
        Try
            iCount = oCmd.ExecuteScalar()
        Finally
            oDBAccess.Close()
        End Try

        MsgBox("连接数据库完毕！", MsgBoxStyle.Information, "提示")
    End Sub

    '选择Access数据库文件
    Private Sub ButSelectAccess_Click(sender As Object, e As EventArgs) Handles ButSelectAccess.Click
        ' Lets the user pick a .mdb file. Only a confirmed choice is copied into TxtAccessPath,
        ' and Cancel leaves the box unchanged. RestoreDirectory puts the process's current
        ' directory back after the dialog closes.
        With OpenDlg
            .InitialDirectory = "c:\"
            .Filter = "Access 数据库文件 (*.mdb)|*.mdb"
            .FilterIndex = 1
            .RestoreDirectory = True
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                TxtAccessPath.Text = .FileName
            End If
        End With
    End Sub

    '测试SQLServer连接
    Private Sub ButTestConnectSQL_Click(sender As Object, e As EventArgs) Handles ButTestConnectSQL.Click
        ' Same probe as ButConnect_Click, but against SQL Server with the settings from
        ' GetSQLServerConnectString: open, count CardList, close.
        Dim oDBSQL As SqlClient.SqlConnection
        Dim oCmd As SqlClient.SqlCommand
        Dim iCount As Integer

        ' Only the database name is required here. An empty server box is passed to the builder as
        ' it is.
        If TxtDataBaseName.Text.Length = 0 Then
            MsgBox("请输入数据库连接信息！", MsgBoxStyle.Critical, "提示")
            Exit Sub
        End If

        Try
            oDBSQL = New SqlClient.SqlConnection(GetSQLServerConnectString)
            oDBSQL.Open()
        Catch ex As Exception
            MsgBox("测试连接数据库失败！" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "提示")
            Exit Sub
        End Try
        oCmd = oDBSQL.CreateCommand
        oCmd.CommandText = "Select count(*) from CardList"
        ' The Finally closes the connection even when the count throws, for example because
        ' CardList is missing.
        Try
            iCount = oCmd.ExecuteScalar()
        Finally
            oDBSQL.Close()
        End Try
        oCmd = Nothing
        MsgBox("连接测试正常！", MsgBoxStyle.Information, "提示")
    End Sub

    '设置编辑控件是否可用
    Private Sub SetLock(bLock As Boolean)
        ' True makes every connection field read-only and disables the buttons and radio buttons
        ' that change them. This way GetAccessConnectString and GetSQLServerConnectString read the
        ' same values for the whole run. BuTransform is left out because it turns into the stop
        ' button.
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

    Private Sub FrmDB_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' This clears the designer's ReadOnly setting on TxtAccessPath, so the path can also be
        ' typed.
        SetLock(False)
        ' Starts idle, so the first click on BuTransform begins a run.
        mTransform = False
    End Sub

    '转换点击事件
    Private Sub BuTransform_Click(sender As Object, e As EventArgs) Handles BuTransform.Click
        ' One button both starts and stops, and mTransform decides which. A start validates the
        ' fields, asks for confirmation, locks the form and launches TransformDB on a new thread.
        ' A stop only clears the flag.
        Dim oTransform As System.Threading.Thread

        If Not mTransform Then
            ' Both the Access path and the SQL Server database name must be filled before a run
            ' can start.
            If TxtAccessPath.Text.Length = 0 Or TxtDataBaseName.Text.Length = 0 Then
                MsgBox("请输入或选择数据库连接信息！", MsgBoxStyle.Critical, "提示")
                Exit Sub
            End If

            ' Answering No leaves the form unlocked and nothing started.
            If MsgBox("此操作将会覆盖SQL Server数据库中的原有数据，进行操作前，请SQL Server备份数据库，请确认是否进行？", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, "警告") = MsgBoxResult.No Then
                Exit Sub
            End If

            ' The flag is set before the thread starts. TransformDB tests it after its first
            ' import step, and a False there would end the run at once.
            SetLock(True)
            mTransform = True
            BuTransform.Text = "停止"
            ' TransformDB runs on its own thread. All control updates from it go through Me.Invoke
            ' in SetTip, AddLog, IniPsbar, PsbarAdd and SetOver.
            oTransform = New System.Threading.Thread(AddressOf TransformDB)
            ' The Thread object is not kept anywhere, so the form cannot join or abort it;
            ' stopping works only through mTransform.
            oTransform.Start()
        Else
            ' Stopping only clears the flag. The worker checks it between steps and then calls
            ' SetOver, which re-enables this button.
            mTransform = False
            ' The button stays disabled until the worker reaches SetOver, so a second click cannot
            ' start a run while the first is still winding down.
            BuTransform.Enabled = False
        End If
    End Sub

    '设置转码结束后的操作
    Private Sub SetOver(Optional bShowOK As Boolean = False)
        ' Runs on the UI thread through Invoke, which blocks the worker until the block returns,
        ' including while the success message box is open. Because it resets mTransform, callers
        ' must read the flag before calling. TransformDB does this when it passes mTransform as
        ' the argument.
        Me.Invoke(Sub()
                      SetLock(False)
                      mTransform = False
                      BuTransform.Text = "转换"
                      BuTransform.Enabled = True
                      If bShowOK Then MsgBox("数据转换完毕！", MsgBoxStyle.Information, "提示")
                  End Sub)
    End Sub

    '设置转码的提示信息
    Private Sub SetTip(sValue As String)
        ' Invoke is synchronous, so the label shows the text before the worker goes on to the step
        ' it describes.
        Me.Invoke(Sub()
                      LblTip.Text = sValue
                  End Sub)

    End Sub

    '添加操作的日志
    Private Sub AddLog(sLog As String)
        ' Called from the worker for every table and remap. Invoke carries the change over to the
        ' UI thread.
        Me.Invoke(Sub()
                      ' The newest entry goes on top, and the whole text is rebuilt on every call.
                      TxtLog.Text = sLog & vbCrLf & TxtLog.Text
                  End Sub)
    End Sub

    '初始化进度条
    Private Sub IniPsbar()
        ' Called first in TransformDB, so each run starts with an empty log and a zeroed bar.
        Me.Invoke(Sub()
                      Psbar.Value = 0
                      ' 11 is the number of PsbarAdd calls in a full run: one after the version
                      ' check, one after each of the nine import steps, and one after
                      ' DeleteTmpCol. Adding a step without raising this makes Value exceed
                      ' Maximum, which throws.
                      Psbar.Maximum = 11
                      TxtLog.Text = String.Empty
                  End Sub)
    End Sub

    '进度条跳动
    Private Sub PsbarAdd()
        Me.Invoke(Sub()
                      ' Each call advances one of the 11 steps set in IniPsbar.
                      Psbar.Value += 1
                  End Sub)
    End Sub

    '转换数据库
    Private Sub TransformDB()
        ' Runs on the worker thread. It opens both connections, checks that the two databases
        ' report the same version, and then calls the import steps in order. Parent tables come
        ' before the tables whose columns point at them, because each remap looks up the parent's
        ' Access_<ID> column. Those columns stay until DeleteTmpCol at the end, so every step can
        ' still match old IDs. A stop request or a failed bulk copy is only noticed after the
        ' current step.
        Dim oStopW As System.Diagnostics.Stopwatch
        Dim oSpan As TimeSpan

        IniPsbar()
        oStopW = New System.Diagnostics.Stopwatch
        oStopW.Start()

        ' Both connections go into the fields, so every helper uses the same open pair. They are
        ' built on this thread from the locked form fields.
        mDBAccess = New System.Data.OleDb.OleDbConnection(GetAccessConnectString)
        mDBSQL = New SqlClient.SqlConnection(GetSQLServerConnectString)
        Try
            ' If Access opens but SQL Server fails, the Access connection is closed before
            ' returning. Close on a connection that never opened does nothing, so the same path
            ' also covers a failed Access open.
            mDBAccess.Open()
            mDBSQL.Open()
        Catch ex As Exception
            MsgBox("连接数据库时发生错误！" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "错误")
            mDBAccess.Close()
            SetOver()
            Exit Sub
        End Try

        ' On a mismatch, SystemValueByte is removed from both databases before they are closed,
        ' since CheckDBVer added it.
        If Not CheckDBVer() Then
            MsgBox("两种数据库的版本不同，请使用门禁软件分别登陆一次两种数据库。", MsgBoxStyle.Critical, "错误")
            SetOver()
            '删除创建的字段
            Dim sSql As String = "ALTER TABLE [SystemInfo]       DROP COLUMN [SystemValueByte]"
            Dim oCmd As OleDb.OleDbCommand
            oCmd = mDBAccess.CreateCommand
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()
            oCmd = Nothing

            Dim oCmd1 As SqlClient.SqlCommand
            oCmd1 = mDBSQL.CreateCommand
            oCmd1.CommandText = sSql
            oCmd1.ExecuteNonQuery()
            oCmd1 = Nothing

            mDBAccess.Close()
            mDBSQL.Close()

            Exit Sub
        End If

        ' First of the 11 progress steps: the version check passed.
        PsbarAdd()
        ' New DataSet for this run; AddTable adds one named table per keyed import. UserList is
        ' imported first because UserLog and PatrolAddRecord are later remapped against its
        ' Access_UserID column.
        mDataSet = New DataSet

        '用户信息
        InputUserInfo()
        PsbarAdd()
        If Not mTransform Then GoTo ExitTransform

        '清空电梯导入的数据
        ClearElevatorInfo()

        ' ClearElevatorInfo above empties four elevator tables before the employee data is
        ' replaced, and logs and skips any table that does not exist. It has no progress tick,
        ' which matches the total of 11.
        If Not mTransform Then GoTo ExitTransform

        '员工数据
        InputEmpl()
        ' InputEmpl above fills Department, PicImage and Personnel. Most later steps remap person
        ' IDs against Personnel's Access_ column.
        PsbarAdd()
        If Not mTransform Then GoTo ExitTransform

        '基础数据
        InputDoorData()
        ' InputDoorData above fills Location and Equipment. The card record, attendance,
        ' conference, patrol and elevator steps all remap EquptID or LctnID against them.
        PsbarAdd()
        If Not mTransform Then GoTo ExitTransform

        '门禁记录类型
        InputDoorCardRecord()
        PsbarAdd()
        If Not mTransform Then GoTo ExitTransform

        '考勤相关
        InputWorkRule()
        PsbarAdd()
        If Not mTransform Then GoTo ExitTransform

        '会议室相关
        InputConference()
        PsbarAdd()
        If Not mTransform Then GoTo ExitTransform

        '巡更
        InputPatrol()
        PsbarAdd()
        If Not mTransform Then GoTo ExitTransform

        '电梯
        InputElevators()
        PsbarAdd()
        If Not mTransform Then GoTo ExitTransform

        '电梯记录
        InputElevatorsRecord()
        PsbarAdd()
        If Not mTransform Then GoTo ExitTransform

' Both normal completion and a stop request end up here, so temporary columns are dropped and the
' connections closed either way. A stop request only takes effect between steps.
ExitTransform:
        DeleteTmpCol()
        PsbarAdd()

        ' The connections are closed only after DeleteTmpCol, which still needs mDBSQL to drop the
        ' columns.
        mDBAccess.Close()
        mDBSQL.Close()
        mDataSet = Nothing
        mDBAccess = Nothing
        mDBSQL = Nothing
        oStopW.Stop()
        oSpan = oStopW.Elapsed
        ' Minutes wraps at 60, and Milliseconds / 10 gives hundredths. Example: 65.437 s shows as
        ' "01:05.44".
        Dim sOk As String = If(mTransform, "数据迁移完毕", "数据迁移未完成") & "，总耗时：" & String.Format("{0:00}:{1:00}.{2:00}", oSpan.Minutes, oSpan.Seconds, oSpan.Milliseconds / 10)
        ' True here means no stop was requested and no bulk copy failed during the run.
        SetTip(sOk)
        AddLog(sOk)
        ' Passing the flag shows the success box only for a completed run. SetOver then resets the
        ' flag.
        SetOver(mTransform)
    End Sub

    '名称匹配事务完毕后删除临时创建的字段
    Private Sub DeleteTmpCol()
        ' Drops the Access_<ID> column of each table imported through the keyed TableTransform
        ' overload (25 of them), plus SystemValueByte from CheckDBVer. A new keyed import needs
        ' its own line here.
        Dim sSQL(100) As String
        Dim oCmd As SqlCommand
        oCmd = mDBSQL.CreateCommand
        ' The ALTER statements get 500 seconds instead of the 30-second default.
        oCmd.CommandTimeout = 500

        sSQL(0) = " ALTER TABLE [UserList]         DROP COLUMN [Access_UserID] "
        sSQL(1) = " ALTER TABLE [Department]       DROP COLUMN [Access_DeptID] "
        sSQL(2) = " ALTER TABLE [PicImage]         DROP COLUMN [Access_PictureID]"
        sSQL(3) = " ALTER TABLE [Personnel]        DROP COLUMN [Access_PersonnelID]"
        sSQL(4) = " ALTER TABLE [Location]         DROP COLUMN [Access_LctnID]"
        sSQL(5) = " ALTER TABLE [Equipment]        DROP COLUMN [Access_EquptID]"
        sSQL(6) = " ALTER TABLE [MapWatch]         DROP COLUMN [Access_MapID]"
        sSQL(7) = " ALTER TABLE [LEDChunnel]       DROP COLUMN [Access_LEDChunnelID]"
        sSQL(8) = " ALTER TABLE [AreaList]         DROP COLUMN [Access_AreaID]"
        sSQL(9) = " ALTER TABLE [MultiVerify]      DROP COLUMN [Access_VerifyID]"
        sSQL(10) = "ALTER TABLE [Multi_GroupEmpl]  DROP COLUMN [Access_GroupEmplID]"
        sSQL(11) = "ALTER TABLE [Multi_GroupAdmin] DROP COLUMN [Access_GroupAdminID]"
        sSQL(12) = "ALTER TABLE [RecordAVIList]    DROP COLUMN [Access_AVIID]"
        sSQL(13) = "ALTER TABLE [RecordImage]      DROP COLUMN [Access_RecordImageID]"
        sSQL(14) = "ALTER TABLE [WorkTimeGroup]    DROP COLUMN [Access_WorkTimeGroupID]"
        sSQL(15) = "ALTER TABLE [WorkSheet]        DROP COLUMN [Access_SheetID]"
        sSQL(16) = "ALTER TABLE [WorkLeaveType]    DROP COLUMN [Access_LeaveTypeID]"
        sSQL(17) = "ALTER TABLE [ConferenceRoom]   DROP COLUMN [Access_RoomID]"
        sSQL(18) = "ALTER TABLE [ConferenceList]   DROP COLUMN [Access_CfID]"
        sSQL(19) = "ALTER TABLE [PatrolRoute]      DROP COLUMN [Access_RouteID]"
        sSQL(20) = "ALTER TABLE [PatrolEmplGroup]  DROP COLUMN [Access_GroupID]"
        sSQL(21) = "ALTER TABLE [PatrolProject]    DROP COLUMN [Access_ProjectID]"
        sSQL(22) = "ALTER TABLE [PatrolMap]        DROP COLUMN [Access_MapID]"
        sSQL(23) = "ALTER TABLE [ElevatorGroup]    DROP COLUMN [Access_ElevatorGroupID]"
        sSQL(24) = "ALTER TABLE [Elevators]        DROP COLUMN [Access_ElevatorID]"
        sSQL(25) = "ALTER TABLE [SystemInfo]       DROP COLUMN [SystemValueByte]"

        ' Each drop stands on its own. A column never added because its table was skipped just
        ' fails and is ignored. The upper bound 25 must match the last index filled above.
        For i As Integer = 0 To 25
            Try
                oCmd.CommandText = sSQL(i)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                '忽略删除失败
            End Try
        Next
        oCmd = Nothing
        sSQL = Nothing
    End Sub

#Region "清空导入的电梯信息"
    Private Sub ClearElevatorInfo()
        ' VB array bounds are inclusive, so (3) gives the four slots 0 to 3 filled below.
        Dim sSqlArr(3) As String
        Dim oCmd As SqlClient.SqlCommand
        oCmd = mDBSQL.CreateCommand

        sSqlArr(0) = "Delete From DelCardOnElevator"
        sSqlArr(1) = "Delete From ElevatorPassword"
        sSqlArr(2) = "Delete From ElevatorPorts"
        sSqlArr(3) = "Delete From EmplOfElevators"

        For i As Integer = 0 To sSqlArr.Length - 1
            Try
                oCmd.CommandText = sSqlArr(i)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                ' Mid from position 13 skips the 12 characters of "Delete From ", so "Delete From
                ' ElevatorPorts" is logged as ElevatorPorts.
                AddLog("表格：" & Mid(sSqlArr(i), 13) & "不存在，跳过！")
            End Try
        Next
    End Sub
#End Region

#Region "电梯记录 ElevatorRecord "
    ''' <summary>
    ''' Copies ElevatorRecord as it is, then rewrites its PersonnelID and ElevatorID from Access IDs
    ''' to the new ones. It must run after InputEmpl and InputElevators, whose Access_ columns it
    ''' matches against.
    ''' </summary>
    Private Sub InputElevatorsRecord()
        TableTransform(New String() {"ElevatorRecord"})
        UpdateTableCol("ElevatorRecord", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("ElevatorRecord", "ElevatorID", "Elevators", "ElevatorID")
    End Sub
#End Region

#Region "电梯 EmplOfElevators_IC  Elevators ElevatorGroup ElevatorPorts EmplOfElevators ElevatorPassword DelCardOnElevator"
    ''' <summary>
    ''' Imports the elevator groups (when SQL Server has that table), then the elevators, then their
    ''' child tables. ElevatorGroup and Elevators are keyed imports whose Access_ columns the child
    ''' remaps read, so each parent is copied before its children.
    ''' </summary>
    Private Sub InputElevators()
        ' CheckTable decides whether SQL Server has ElevatorGroup. Without it, both the group
        ' import and the Elevators group remap are skipped.
        If CheckTable(mDBSQL.CreateCommand, "ElevatorGroup") Then
            TableTransform("ElevatorGroup", "ElevatorGroupID", False)
            AddTable(mDataSet, "ElevatorGroup", "ElevatorGroupID,Access_ElevatorGroupID")
            If Not mTransform Then Exit Sub

            TableTransform(New String() {"EmplOfElevators_IC"})
            UpdateTableCol("EmplOfElevators_IC", "PersonnelID", "Personnel", "PersonnelID")
            UpdateTableCol("EmplOfElevators_IC", "ElevatorGroupID", "ElevatorGroup", "ElevatorGroupID")
            If Not mTransform Then Exit Sub
        End If

        '电梯
        TableTransform("Elevators", "ElevatorID", False)
        AddTable(mDataSet, "Elevators", "ElevatorID,Access_ElevatorID")
        UpdateTableCol("Elevators", "LctnID", "Location", "LctnID")
        ' Same table check as above. The group remap on Elevators runs only when ElevatorGroup
        ' exists and was imported.
        If CheckTable(mDBSQL.CreateCommand, "ElevatorGroup") Then
            UpdateTableCol("Elevators", "ElevatorGroupID", "ElevatorGroup", "ElevatorGroupID")
            If Not mTransform Then Exit Sub
        End If

        ' These four tables were already emptied by ClearElevatorInfo, and TableTransform deletes
        ' their rows again before copying.
        TableTransform(New String() {"ElevatorPorts", "EmplOfElevators", "ElevatorPassword", "DelCardOnElevator"})
        UpdateTableCol("ElevatorPorts", "ElevatorID", "Elevators", "ElevatorID")
        UpdateTableCol("EmplOfElevators", "ElevatorID", "Elevators", "ElevatorID")
        UpdateTableCol("EmplOfElevators", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("ElevatorPassword", "ElevatorID", "Elevators", "ElevatorID")
        UpdateTableCol("DelCardOnElevator", "ElevatorID", "Elevators", "ElevatorID")
        If Not mTransform Then Exit Sub
    End Sub
#End Region

#Region "巡更 PatrolEqupt PatrolRoute PatrolRouteEqupt PatrolEmplGroup PatrolEmpl PatrolProject PatrolProjectRoute PatrolAddRecord PatrolMap PatrolMapEqupt"
    ''' <summary>
    ''' Each patrol parent (route, employee group, project, map) is a keyed import followed by
    ''' AddTable. The link tables that point at it are copied only afterwards and then remapped.
    ''' Equipment, Personnel and UserList come from earlier steps.
    ''' </summary>
    Private Sub InputPatrol()
        TableTransform(New String() {"PatrolEqupt"})
        UpdateTableCol("PatrolEqupt", "EquptID", "Equipment", "EquptID")
        If Not mTransform Then Exit Sub

        '巡更路线
        TableTransform("PatrolRoute", "RouteID", False)
        AddTable(mDataSet, "PatrolRoute", "RouteID,Access_RouteID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"PatrolRouteEqupt"})
        UpdateTableCol("PatrolRouteEqupt", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("PatrolRouteEqupt", "RouteID", "PatrolRoute", "RouteID")
        If Not mTransform Then Exit Sub

        TableTransform("PatrolEmplGroup", "GroupID", False)
        AddTable(mDataSet, "PatrolEmplGroup", "GroupID,Access_GroupID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"PatrolEmpl"})
        UpdateTableCol("PatrolEmpl", "GroupID", "PatrolEmplGroup", "GroupID")
        UpdateTableCol("PatrolEmpl", "PersonnelID", "Personnel", "PersonnelID")
        If Not mTransform Then Exit Sub

        '巡更项目
        TableTransform("PatrolProject", "ProjectID", False)
        AddTable(mDataSet, "PatrolProject", "ProjectID,Access_ProjectID")
        ' The target column name need not match the parent's. ProjectGroupID is matched against
        ' PatrolEmplGroup.Access_GroupID and set to that group's new GroupID.
        UpdateTableCol("PatrolProject", "ProjectGroupID", "PatrolEmplGroup", "GroupID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"PatrolProjectRoute"})
        UpdateTableCol("PatrolProjectRoute", "ProjectID", "PatrolProject", "ProjectID")
        UpdateTableCol("PatrolProjectRoute", "RouteID", "PatrolRoute", "RouteID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"PatrolAddRecord"})
        UpdateTableCol("PatrolAddRecord", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("PatrolAddRecord", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("PatrolAddRecord", "UserID", "UserList", "UserID")
        If Not mTransform Then Exit Sub

        TableTransform("PatrolMap", "MapID", False)
        AddTable(mDataSet, "PatrolMap", "MapID,Access_MapID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"PatrolMapEqupt"})
        UpdateTableCol("PatrolMapEqupt", "MapID", "PatrolMap", "MapID")
        UpdateTableCol("PatrolMapEqupt", "EquptID", "Equipment", "EquptID")
        If Not mTransform Then Exit Sub
    End Sub
#End Region

#Region "会议室 ConferenceRoom ConferenceList ConferenceEqupt ConferenceEmpl"
    ''' <summary>
    ''' Rooms and conference lists come first, then the equipment and attendee link tables that
    ''' refer to them.
    ''' </summary>
    Private Sub InputConference()
        TableTransform("ConferenceRoom", "RoomID", False)
        AddTable(mDataSet, "ConferenceRoom", "RoomID,Access_RoomID")
        If Not mTransform Then Exit Sub

        TableTransform("ConferenceList", "CfID", False)
        AddTable(mDataSet, "ConferenceList", "CfID,Access_CfID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"ConferenceEqupt", "ConferenceEmpl"})
        '地点
        UpdateTableCol("ConferenceEqupt", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("ConferenceEqupt", "RoomID", "ConferenceRoom", "RoomID")
        '会议表 
        UpdateTableCol("ConferenceEmpl", "CfID", "ConferenceList", "CfID")
        ' EmplID holds a person ID, so it is matched through Personnel's Access_PersonnelID.
        UpdateTableCol("ConferenceEmpl", "EmplID", "Personnel", "PersonnelID")
        UpdateTableCol("ConferenceEmpl", "EquptID", "Equipment", "EquptID")
        If Not mTransform Then Exit Sub
    End Sub
#End Region

#Region "考勤相关"
    ''' <summary>
    ''' Attendance tables in order: the equipment list and rules, time groups, sheets and leave
    ''' types, then the record tables that point at them. WorkRule is copied without any ID remap.
    ''' </summary>
    Private Sub InputWorkRule()
        '考勤参数

        TableTransform(New String() {"WorkEquptList", "WorkRule"})
        UpdateTableCol("WorkEquptList", "EquptID", "Equipment", "EquptID")
        If Not mTransform Then Exit Sub

        TableTransform("WorkTimeGroup", "WorkTimeGroupID", False)
        AddTable(mDataSet, "WorkTimeGroup", "WorkTimeGroupID,Access_WorkTimeGroupID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"WorkPeriod"})
        UpdateTableCol("WorkPeriod", "WorkTimeGroupID", "WorkTimeGroup", "WorkTimeGroupID")
        If Not mTransform Then Exit Sub

        TableTransform("WorkSheet", "SheetID", False)
        AddTable(mDataSet, "WorkSheet", "SheetID,Access_SheetID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"WorkSheet_List", "WorkEmployee", "WorkList"})
        UpdateTableCol("WorkSheet_List", "SheetID", "WorkSheet", "SheetID")
        UpdateTableCol("WorkSheet_List", "WorkTimeGroupID", "WorkTimeGroup", "WorkTimeGroupID")
        UpdateTableCol("WorkEmployee", "SheetID", "WorkSheet", "SheetID")
        UpdateTableCol("WorkEmployee", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("WorkList", "PersonnelID", "Personnel", "PersonnelID")
        If Not mTransform Then Exit Sub

        TableTransform("WorkLeaveType", "LeaveTypeID", False)
        AddTable(mDataSet, "WorkLeaveType", "LeaveTypeID,Access_LeaveTypeID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"WorkLeaveRecord", "WorkEgressionRecord", "WorkOvertimeRecord", "WorkChanageListRecord", "WorkAddRecord"})
        UpdateTableCol("WorkLeaveRecord", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("WorkLeaveRecord", "LeaveTypeID", "WorkLeaveType", "LeaveTypeID")
        UpdateTableCol("WorkEgressionRecord", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("WorkOvertimeRecord", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("WorkChanageListRecord", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("WorkAddRecord", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("WorkAddRecord", "WorkTimeGroupID", "WorkTimeGroup", "WorkTimeGroupID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"WorkDayRecord", "WorkMonthRecord"})
        UpdateTableCol("WorkDayRecord", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("WorkDayRecord", "WorkTimeGroupID", "WorkTimeGroup", "WorkTimeGroupID")
        UpdateTableCol("WorkMonthRecord", "PersonnelID", "Personnel", "PersonnelID")
        If Not mTransform Then Exit Sub
    End Sub
#End Region

#Region "门禁记录类型 CardRecord RecordImage RecordAVIList"
    ''' <summary>
    ''' RecordAVIList comes before RecordImage because RecordImage.AVIID is remapped against it.
    ''' CardRecord.PictureID is then remapped against RecordImage, not PicImage.
    ''' </summary>
    Private Sub InputDoorCardRecord()
        TableTransform("RecordAVIList", "AVIID", False)
        AddTable(mDataSet, "RecordAVIList", "AVIID,Access_AVIID")
        If Not mTransform Then Exit Sub

        TableTransform("RecordImage", "RecordImageID", False)
        AddTable(mDataSet, "RecordImage", "RecordImageID,Access_RecordImageID")
        UpdateTableCol("RecordImage", "AVIID", "RecordAVIList", "AVIID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"CardRecord"})
        UpdateTableCol("CardRecord", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("CardRecord", "PictureID", "RecordImage", "RecordImageID")
        UpdateTableCol("CardRecord", "PersonnelID", "Personnel", "PersonnelID")
        If Not mTransform Then Exit Sub
    End Sub
#End Region

#Region "门禁基础数据 Location Equipment TimePiece PasswordList EmplOfEqup AreaEmpl Holiday VideoChunnel"
    ''' <summary>
    ''' Location is a default table, so its SQL Server row with ID 1 is kept and overwritten from
    ''' Access instead of being deleted.
    ''' </summary>
    Private Sub InputDoorData()
        '地点
        TableTransform("Location", "LctnID", True)
        AddTable(mDataSet, "Location", "LctnID,Access_LctnID")
        ' Location refers to itself through ParentID. The old-to-new ID pairs come from the
        ' snapshot AddTable just loaded, so AddTable must run first.
        UpdateTableCol("Location", "ParentID", mDataSet.Tables("Location"), "LctnID", "Access_LctnID")
        If Not mTransform Then Exit Sub

        '设备
        '不是默认表，需要把访问表内容导入到SQLServer
        TableTransform("Equipment", "EquptID", False)
        AddTable(mDataSet, "Equipment", "EquptID,Access_EquptID")
        UpdateTableCol("Equipment", "LctnID", "Location", "LctnID")
        If Not mTransform Then Exit Sub

        '员工与设备
        TableTransform(New String() {"EmplOfEqupt"})
        UpdateTableCol("EmplOfEqupt", "PersonnelID", "Personnel", "PersonnelID")
        UpdateTableCol("EmplOfEqupt", "EquptID", "Equipment", "EquptID")
        If Not mTransform Then Exit Sub

        '时间 密码 节假日 视频通道
        TableTransform(New String() {"TimePiece", "PasswordList", "Holiday", "VideoChunnel", "DeleteCardList", "DoorReaderList", "MuchCardGroup"})
        ' TimePiece and Holiday above are copied without any column rewrite. The other five get
        ' their equipment IDs remapped, and MuchCardGroup also its person IDs.
        UpdateTableCol("PasswordList", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("VideoChunnel", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("DeleteCardList", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("DoorReaderList", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("MuchCardGroup", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("MuchCardGroup", "PersonnelID", "Personnel", "PersonnelID")
        If Not mTransform Then Exit Sub

        '地图考勤
        TableTransform("MapWatch", "MapID", False)
        AddTable(mDataSet, "MapWatch", "MapID,Access_MapID")
        ' MapImage holds a picture ID and is matched against PicImage from InputEmpl.
        UpdateTableCol("MapWatch", "MapImage", "PicImage", "PictureID")
        TableTransform(New String() {"MapWatchEqupt"})
        UpdateTableCol("MapWatchEqupt", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("MapWatchEqupt", "MapID", "MapWatch", "MapID")
        If Not mTransform Then Exit Sub

        '参数设置 - 提示 - 单路显示
        TableTransform("LEDChunnel", "LEDChunnelID", False)
        AddTable(mDataSet, "LEDChunnel", "LEDChunnelID,Access_LEDChunnelID")
        TableTransform(New String() {"LEDChunnelEqupt", "LEDChunnelDeptMask"})
        UpdateTableCol("LEDChunnelEqupt", "EquptID", "Equipment", "EquptID")
        UpdateTableCol("LEDChunnelEqupt", "LEDChunnelID", "LEDChunnel", "LEDChunnelID")
        UpdateTableCol("LEDChunnelDeptMask", "LEDChunnelID", "LEDChunnel", "LEDChunnelID")
        UpdateTableCol("LEDChunnelDeptMask", "DeptID", "Department", "DeptID")
        If Not mTransform Then Exit Sub

        '区域信息
        If CheckTable(mDBSQL.CreateCommand, "AreaList") Then
            ' AreaList and MultiVerify are optional. When SQL Server lacks the table, the whole
            ' block is skipped.
            TableTransform("AreaList", "AreaID", False)
            AddTable(mDataSet, "AreaList", "AreaID,Access_AreaID")
            ' AreaListLED and AreaListLEDLeafRow are in the copy list even when they are missing.
            ' TableTransform logs and skips any table it cannot empty.
            TableTransform(New String() {"AreaListOfDoor", "AreaListOfEmpl", "AreaListLED", "AreaListLEDLeafRow"})
            UpdateTableCol("AreaListOfDoor", "EquptID", "Equipment", "EquptID")
            UpdateTableCol("AreaListOfDoor", "AreaID", "AreaList", "AreaID")
            UpdateTableCol("AreaListOfEmpl", "AreaID", "AreaList", "AreaID")
            UpdateTableCol("AreaListOfEmpl", "PersonnelID", "Personnel", "PersonnelID")
            ' The entry and leave doors are equipment IDs, so both go through
            ' Equipment.Access_EquptID.
            UpdateTableCol("AreaListOfEmpl", "EntryDoorID", "Equipment", "EquptID")
            UpdateTableCol("AreaListOfEmpl", "LeaveDoorID", "Equipment", "EquptID")
            ' AreaListLEDLeafRow is remapped under this same check on AreaListLED.
            If CheckTable(mDBSQL.CreateCommand, "AreaListLED") Then
                UpdateTableCol("AreaListLED", "AreaID", "AreaList", "AreaID")
                UpdateTableCol("AreaListLEDLeafRow", "AreaID", "AreaList", "AreaID")
                If Not mTransform Then Exit Sub
            End If
        End If

        '多人验证表
        If CheckTable(mDBSQL.CreateCommand, "MultiVerify") Then
            TableTransform("MultiVerify", "VerifyID", False)
            AddTable(mDataSet, "MultiVerify", "VerifyID,Access_VerifyID")
            ' DoorID and ExtendDoor both hold equipment IDs.
            UpdateTableCol("MultiVerify", "DoorID", "Equipment", "EquptID")
            UpdateTableCol("MultiVerify", "ExtendDoor", "Equipment", "EquptID")

            TableTransform("Multi_GroupEmpl", "GroupEmplID", False)
            AddTable(mDataSet, "Multi_GroupEmpl", "GroupEmplID,Access_GroupEmplID")
            TableTransform("Multi_GroupAdmin", "GroupAdminID", False)
            AddTable(mDataSet, "Multi_GroupAdmin", "GroupAdminID,Access_GroupAdminID")
            TableTransform(New String() {"MultiVerify_GroupEmpl", "Multi_GroupEmplList", "MultiVerify_GroupAdmin", "Multi_GroupAdminList"})

            UpdateTableCol("MultiVerify_GroupEmpl", "VerifyID", "MultiVerify", "VerifyID")
            UpdateTableCol("MultiVerify_GroupEmpl", "GroupEmplID", "Multi_GroupEmpl", "GroupEmplID")
            UpdateTableCol("Multi_GroupEmplList", "GroupEmplID", "Multi_GroupEmpl", "GroupEmplID")
            UpdateTableCol("Multi_GroupEmplList", "PersonnelID", "Personnel", "PersonnelID")
            UpdateTableCol("MultiVerify_GroupAdmin", "VerifyID", "MultiVerify", "VerifyID")
            UpdateTableCol("MultiVerify_GroupAdmin", "GroupAdminID", "Multi_GroupAdmin", "GroupAdminID")
            UpdateTableCol("Multi_GroupAdminList", "GroupAdminID", "Multi_GroupAdmin", "GroupAdminID")
            UpdateTableCol("Multi_GroupAdminList", "PersonnelID", "Personnel", "PersonnelID")

            If Not mTransform Then Exit Sub
        End If
    End Sub
#End Region

#Region "员工数据 NationType FaithType Corporation JobType CountryType Department Personnel  PicImage CardList FingerprintInfo FingerprintUser"
    Private Sub InputEmpl()
        ' Lookup tables are copied with their Access values unchanged. Nothing is remapped against
        ' them, so their IDs stay as they were in Access.
        TableTransform(New String() {"NationType", "JobType", "CountryType", "NativePlaceType", "IdentityCardType", "StudyType", "DegreeType", "TechnicalType", "FaithType"})
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"Corporation"})
        If Not mTransform Then Exit Sub

        ' Department is a default table, so its row with ID 1 is kept and overwritten from Access.
        TableTransform("Department", "DeptID", True)
        AddTable(mDataSet, "Department", "DeptID,Access_DeptID")
        ' Same self-reference as Location: AddTable must have loaded Department before this remap.
        UpdateTableCol("Department", "ParentID", mDataSet.Tables("Department"), "DeptID", "Access_DeptID")
        If Not mTransform Then Exit Sub

        TableTransform("PicImage", "PictureID", False)
        AddTable(mDataSet, "PicImage", "PictureID,Access_PictureID")
        If Not mTransform Then Exit Sub

        ' Personnel is copied and its DepartmentID and PImage rewritten before AddTable takes its
        ' snapshot, so the snapshot holds the final values.
        TableTransform("Personnel", "PersonnelID", False)
        UpdateTableCol("Personnel", "DepartmentID", "Department", "DeptID")
        UpdateTableCol("Personnel", "PImage", "PicImage", "PictureID")
        AddTable(mDataSet, "Personnel", "PersonnelID,Access_PersonnelID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"CardList"})
        UpdateTableCol("CardList", "PersonnelID", "Personnel", "PersonnelID")
        If Not mTransform Then Exit Sub

        ' The fingerprint tables are copied only when SQL Server has FingerprintUser. Both are
        ' copied as they are.
        If CheckTable(mDBSQL.CreateCommand, "FingerprintUser") Then
            TableTransform(New String() {"FingerprintUser", "FingerprintInfo"})
            If Not mTransform Then Exit Sub
        End If
    End Sub
#End Region

#Region "用户信息表"
    Private Sub InputUserInfo()
        ' UserList is a default table: SQL Server keeps the row with ID 1 and overwrites it from
        ' Access.
        TableTransform("UserList", "UserID", True)
        AddTable(mDataSet, "UserList", "UserID,Access_UserID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"UserLog"})
        UpdateTableCol("UserLog", "UserID", "UserList", "UserID")
        If Not mTransform Then Exit Sub

        TableTransform(New String() {"SystemInfo"})
        Dim sSql As String
        ' SystemInfo was bulk copied with the SystemValueByte bytes taken from Access, and
        ' SystemValue is rebuilt from those bytes here. The column must still exist at this point;
        ' DeleteTmpCol drops it at the end. nchar(200) pads the value to 200 characters.
        sSql = "Update [SystemInfo] Set [SystemValue]=cast([SystemValueByte] as nchar(200))"
        ' Runs on mDBSQL with the default command timeout.
        Dim oCmd As New SqlClient.SqlCommand(sSql, mDBSQL)
        oCmd.ExecuteNonQuery()
        If Not mTransform Then Exit Sub
    End Sub
#End Region

    ''' <summary>
    ''' Loads the whole SQL Server table into the given DataSet under its own name. Fill adds rows
    ''' to an existing table of that name, so loading one table twice in a run would hold its rows
    ''' twice.
    ''' </summary>
    Private Sub AddTable(oDataSet As DataSet, sTableName As String)
        Dim oCmd As SqlClient.SqlCommand
        oCmd = mDBSQL.CreateCommand
        oCmd.CommandText = "Select * From " + sTableName
        Dim oDataAdapter As New SqlClient.SqlDataAdapter(oCmd)
        oDataAdapter.Fill(oDataSet, sTableName)
    End Sub

    ''' <summary>
    ''' Same load as the two-argument overload. Every column, including Access_&lt;ID&gt;, is read
    ''' after TableTransform, so each row pairs a new ID with its old Access ID. It is called right
    ''' after each keyed import.
    ''' </summary>
    Private Sub AddTable(oDataSet As DataSet, sTableName As String, sColsList As String)
        Dim oCmd As SqlClient.SqlCommand
        oCmd = mDBSQL.CreateCommand
        oCmd.CommandText = "Select * From " + sTableName
        Dim oDataAdapter As New SqlClient.SqlDataAdapter(oCmd)
        oDataAdapter.Fill(oDataSet, sTableName)
    End Sub

    '检查表字段是否存在
    Private Function CheckTableCol(oCmd As OleDb.OleDbCommand, sTableName As String, sColName As String) As Boolean
        ' Probes by running a query. Any error, whether the table or the column is missing, gives
        ' False. An empty table still gives True, because ExecuteScalar returns Nothing without
        ' throwing. The command passed in is reused, so its CommandText is overwritten.
        Dim sSQL As String
        '检查数据库中表
        sSQL = "Select Top 1 " & sColName & " From " & sTableName & " "
        oCmd.CommandText = sSQL
        Try
            oCmd.ExecuteScalar()
            CheckTableCol = True
        Catch ex As Exception
            CheckTableCol = False
        End Try
    End Function
    '检查表字段是否存在
    Private Function CheckTableCol(oCmd As SqlClient.SqlCommand, sTableName As String, sColName As String) As Boolean
        ' SQL Server version of the Access probe, with the same True/False rules. Only CommandText
        ' changes, so the caller's timeout and transaction settings on the command stay as they
        ' were.
        Dim sSQL As String
        '检查数据库中表
        sSQL = "Select Top 1 " & sColName & " From " & sTableName
        oCmd.CommandText = sSQL
        Try
            oCmd.ExecuteScalar()
            CheckTableCol = True
        Catch ex As Exception
            CheckTableCol = False
        End Try
    End Function

    '检查表是否存在
    Private Function CheckTable(oCmd As SqlClient.SqlCommand, sTableName As String) As Boolean
        ' True when the table can be queried, even if it has no rows; any error gives False.
        Dim sSQL As String
        '检查数据库中表
        sSQL = "Select Top 1 * From " & sTableName
        oCmd.CommandText = sSQL
        Try
            oCmd.ExecuteScalar()
            CheckTable = True
        Catch ex As Exception
            CheckTable = False
        End Try
    End Function

    '通过字段匹配方式更新表中字段
    '目标SQlServer 数据表sTargetTableName 的字段sTargetCol 的值，更新为Access数据表sSourceTableName 中字段sSourceCol值中所对应的值
    Private Sub UpdateTableCol(sTargetTableName As String, sTargetCol As String, sSourceTableName As String, sSourceCol As String)
        Dim oCmd As SqlClient.SqlCommand
        Dim oStopW As Stopwatch
        Dim oSpan As TimeSpan
        Dim sLog As String
        Dim sSQL As String
        Dim sConstraintName As String
        ' One command serves every statement below, so the 500-second timeout applies to all of
        ' them.
        oCmd = mDBSQL.CreateCommand
        'Access表中迁移的表都有相关ID（例如UserID等），赋值到SqlServer中表的列为Access_ID中。现在把SQL Server表中的TragetCol 对应SourceCol的数据更新为他们的相同Access_TargetCol的值

        sLog = "更新表：[" & sTargetTableName & "] 中字段 [" & sTargetCol & "]"
        SetTip(sLog)
        oCmd.CommandTimeout = 500

        '初始化临时列
        Try

            ' TmpFlag is reset or created on each call and marks rows already rewritten. If the
            ' table is missing, the ALTER fails and this remap is skipped with a log line.
            If CheckTableCol(oCmd, sTargetTableName, "TmpFlag") Then
                oCmd.CommandText = "Update " & sTargetTableName & " Set TmpFlag = 0"
                oCmd.ExecuteNonQuery()
            Else
                ' DEFAULT 0 fills the existing rows. SQL Server gives the default constraint a
                ' generated name beginning DF__ that carries part of the table and column names,
                ' and the '%Tmp%' lookup further down relies on that name to find and drop it.
                oCmd.CommandText = "ALTER TABLE [" & sTargetTableName & "] ADD [TmpFlag] [bit] NOT NULL DEFAULT 0 "
                oCmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            AddLog(sLog & "失败，因为表不存在！")
            Exit Sub
        End Try

        ' One statement remaps every row. The target column holds an Access ID, which is looked up
        ' in the parent's Access_<SourceCol> column and replaced by that parent row's new ID.
        ' Example: Personnel.DepartmentID 7 matches the Department row with Access_DeptID 7 and
        ' DeptID 12, so it becomes 12. Rows whose value is 0 or less, or that have no matching
        ' parent, keep their Access value.
        sSQL = "Update @TargetTableName Set @TargetTableName.@TargetCol = (select @SourceTableName.@SourceCol from @SourceTableName where @TargetTableName.@TargetCol=@SourceTableName.Access_@SourceCol) ,@TargetTableName.[TmpFlag]=1  "
        sSQL += "where @TargetTableName.@TargetCol>0 and @TargetTableName.[TmpFlag] =0 and (select @SourceTableName.@SourceCol from @SourceTableName where @TargetTableName.@TargetCol=@SourceTableName.Access_@SourceCol) >0"
        ' The names are inserted by plain text replacement, not as SQL parameters, and they go in
        ' unbracketed. Example: target Personnel/DepartmentID with source Department/DeptID turns
        ' Access_@SourceCol into Access_DeptID. The subquery may find at most one parent row per
        ' value, so each Access_ value in the parent must be unique, or SQL Server rejects the
        ' update.
        sSQL = sSQL.Replace("@TargetTableName", sTargetTableName)
        sSQL = sSQL.Replace("@TargetCol", sTargetCol)
        sSQL = sSQL.Replace("@SourceTableName", sSourceTableName)
        sSQL = sSQL.Replace("@SourceCol", sSourceCol)
        oStopW = New System.Diagnostics.Stopwatch
        oStopW.Start()
        oCmd.CommandText = sSQL
        oCmd.ExecuteNonQuery()
        oStopW.Stop()
        oSpan = oStopW.Elapsed
        ' Only the remap statement is timed; the setup and cleanup statements are not.
        sLog = sLog & "命令执行完毕：" & String.Format("{0:00}:{1:00}.{2:00}", oSpan.Minutes, oSpan.Seconds, oSpan.Milliseconds / 10)
        '删除列
        oCmd.CommandText = "select a.name from sysobjects a left join syscomments b on a.id = b.id where a.parent_obj= object_id('" & sTargetTableName & "') and a.name like '%Tmp%' "
        sConstraintName = oCmd.ExecuteScalar
        If sConstraintName.Length > 0 Then
            ' Without the COLUMN keyword, ALTER TABLE ... DROP treats the name as a constraint.
            oCmd.CommandText = "ALTER TABLE [" & sTargetTableName & "] DROP " & sConstraintName
            oCmd.ExecuteNonQuery()
        End If
        ' With the column gone, the next remap on this table creates it again with a new default.
        oCmd.CommandText = "ALTER TABLE [" & sTargetTableName & "] DROP COLUMN [TmpFlag] "
        oCmd.ExecuteNonQuery()
        oCmd = Nothing
        AddLog(sLog)
    End Sub

    '通过字段匹配方式更新表中字段
    '目标SQlServer 数据表sTargetTableName 的字段sTargetCol 的值，更新为Access数据表sSourceTableName 中字段sSourceCol值中所对应的值
    Private Sub UpdateTableCol(sTargetTableName As String, sTargetCol As String, oSourceTable As DataTable, sSourceCol As String, sSourceCompare As String)
        Dim oCmd As SqlClient.SqlCommand
        Dim oStopW As Stopwatch
        Dim oSpan As TimeSpan
        Dim sLog As String
        Dim sConstraintName As String

        oCmd = mDBSQL.CreateCommand
        'Access表中迁移的表都有相关ID（例如UserID等），赋值到SqlServer中表的列为Access_ID中。现在把SQL Server表中的TragetCol 对应SourceCol的数据更新为他们的相同Access_TargetCol的值

        oStopW = New System.Diagnostics.Stopwatch
        oStopW.Start()
        ' The log shows how many snapshot rows drive the loop. Each row issues one UPDATE.
        sLog = "更新表：[" & sTargetTableName & "] 中字段 [" & sTargetCol & "]，需循环数:" & oSourceTable.Rows.Count
        SetTip(sLog)
        ' The TmpFlag setup below matches the other overload, but it has no Try, so a missing
        ' table throws there instead of being logged.
        oCmd.CommandTimeout = 500

        '初始化临时列
        If CheckTableCol(oCmd, sTargetTableName, "TmpFlag") Then
            oCmd.CommandText = "Update " & sTargetTableName & " Set TmpFlag = 0"
            oCmd.ExecuteNonQuery()
        Else
            oCmd.CommandText = "ALTER TABLE [" & sTargetTableName & "] ADD [TmpFlag] [bit] NOT NULL DEFAULT 0 "
            oCmd.ExecuteNonQuery()
        End If

        Dim tran As SqlClient.SqlTransaction = Nothing
        Dim iTargetKeyColFlag As Integer
        Dim iSourceKeyColFlag As Integer
        ' iTargetKeyColFlag is the ordinal of the new-ID column (sSourceCol), and
        ' iSourceKeyColFlag is the ordinal of the Access-ID column (sSourceCompare). IndexOf
        ' returns -1 for a name the snapshot lacks.
        iTargetKeyColFlag = oSourceTable.Columns.IndexOf(sSourceCol)
        iSourceKeyColFlag = oSourceTable.Columns.IndexOf(sSourceCompare)
        ' The per-row updates run in one transaction and become visible together at Commit.
        tran = mDBSQL.BeginTransaction()
        oCmd.Transaction = tran

        ' Each execution sets the rows whose column still equals one Access ID to that row's new
        ' ID. Rows whose value matches no Access ID in the snapshot are never touched.
        oCmd.CommandText = "Update [" & sTargetTableName & "] Set [" & sTargetCol & "] =@TargetCol,TmpFlag = 1 Where  [" & sTargetCol & "] = @SourceCompare And TmpFlag =0 "
        ' Both parameters are typed Int, so the ID values must fit a 32-bit integer.
        oCmd.Parameters.Add("@TargetCol", SqlDbType.Int)
        oCmd.Parameters.Add("@SourceCompare", SqlDbType.Int)
        Dim oRow As DataRow
        ' Each pass rewrites only rows whose column still holds an Access ID, and sets TmpFlag so
        ' that no row is rewritten twice. Example: Access IDs 1 and 2 get new IDs 2 and 3. The row
        ' with ParentID 1 becomes 2 on the first pass; without the flag, the pass for Access ID 2
        ' would then turn it into 3.
        For i As Integer = 0 To oSourceTable.Rows.Count - 1
            oRow = oSourceTable.Rows(i)
            oCmd.Parameters(0).Value = oRow(iTargetKeyColFlag)
            oCmd.Parameters(1).Value = oRow(iSourceKeyColFlag)
            oCmd.ExecuteNonQuery()
        Next
        oStopW.Stop()

        ' The stopwatch restarts without Reset, so the logged time is the loop plus the commit.
        oStopW.Start()
        tran.Commit()
        oCmd = Nothing
        ' A fresh command is needed because oCmd is still bound to the committed transaction.
        oCmd = mDBSQL.CreateCommand

        oStopW.Stop()
        oSpan = oStopW.Elapsed
        sLog = sLog & "命令执行完毕：" & String.Format("{0:00}:{1:00}.{2:00}", oSpan.Minutes, oSpan.Seconds, oSpan.Milliseconds / 10)
        '删除列
        oCmd.CommandText = "select a.name from sysobjects a left join syscomments b on a.id = b.id where a.parent_obj= object_id('" & sTargetTableName & "') and a.name like '%Tmp%' "
        sConstraintName = oCmd.ExecuteScalar
        If sConstraintName.Length > 0 Then
            oCmd.CommandText = "ALTER TABLE [" & sTargetTableName & "] DROP " & sConstraintName
            oCmd.ExecuteNonQuery()
        End If
        oCmd.CommandText = "ALTER TABLE [" & sTargetTableName & "] DROP COLUMN [TmpFlag] "
        oCmd.ExecuteNonQuery()
        oCmd = Nothing
        AddLog(sLog)
    End Sub

    '转换表名称为sTableName的表，此表有对应的主键列sIDName，此列的数据值=ID，如是主列合并表，则ID不能=1
    '信息会写入到mDBSQL数据库
    Private Sub TableTransform(sTableName As String, sIDName As String, Optional bDefaultTable As Boolean = False)
        '结构是：Access表中存放的ID列作为SQLServer对应的字段的名称为Access加上原来名称（如Access_UserID）
        Dim sLog As String
        ' Imports one keyed table. It deletes the SQL Server rows (all of them, or all but ID 1
        ' for a default table) and adds an Access_<ID> column if missing. It then reads the Access
        ' rows into a DataTable shaped like the SQL Server table, with the Access ID moved into
        ' Access_<ID>, and bulk copies them. Afterwards AddTable and UpdateTableCol can match old
        ' IDs to new ones.
        Dim oCmd As SqlClient.SqlCommand
        oCmd = mDBSQL.CreateCommand
        oCmd.CommandTimeout = 500

        '删除除SQl Server表中数据
        Dim sAccessName As String
        ' Example: sIDName DeptID gives Access_DeptID, the name DeleteTmpCol drops at the end.
        sAccessName = "Access_" & sIDName
        If Not bDefaultTable Then
            oCmd.CommandText = "Delete From " & sTableName
        Else
            ' Default tables keep the row with ID 1 in SQL Server. It is overwritten from Access
            ' row 1 below rather than reinserted.
            oCmd.CommandText = "Delete From " & sTableName & " Where " & sIDName & " <> 1"
        End If

        ' Any failure of the delete is taken as a missing table, and this table is skipped with a
        ' log line.
        Try
            oCmd.ExecuteNonQuery()
        Catch ex As Exception
            AddLog("数据表[" & sTableName & "]不存在，跳过！")
            Exit Sub
        End Try

        '检查数据库中表如有没建立需要建立的字段
        If Not CheckTableCol(oCmd, sTableName, sAccessName) Then
            oCmd.CommandText = "ALTER TABLE [" & sTableName & "] ADD [" & sAccessName & "] [int]"
            oCmd.ExecuteNonQuery()
            ' For a default table, the kept row 1 gets Access_<ID> = 1, so even if Access has no
            ' rows it still matches children that refer to Access ID 1. This happens only when the
            ' column is first created.
            If bDefaultTable Then
                oCmd.CommandText = "Update " & sTableName & " Set " & sAccessName & " = " & sIDName
                oCmd.ExecuteNonQuery()
            End If
        End If

        oCmd = Nothing
        '使用临时数据表，DataTable 先导入Access的数据，再更新到SqlServer
        '先使用一行的空表初始化DataAdapter，
        Dim oCmdInsert As SqlClient.SqlCommand
        oCmdInsert = mDBSQL.CreateCommand
        Dim oDataSetTmp As New DataSet
        Dim oCmdSource As OleDb.OleDbCommand
        oCmdSource = mDBAccess.CreateCommand


        If bDefaultTable Then
            ' The adapter's query decides what Fill returns and what Update can write; for a
            ' default table that is only row 1.
            oCmdInsert.CommandText = "Select * From " & sTableName & " Where " & sIDName & " = 1"
        Else
            oCmdInsert.CommandText = "Select * From " & sTableName
        End If

        Dim oDataAdapter As SqlClient.SqlDataAdapter
        Dim oBuilder As SqlCommandBuilder
        oDataAdapter = New SqlClient.SqlDataAdapter(oCmdInsert)
        ' SqlCommandBuilder generates the UPDATE that oDataAdapter.Update uses for row 1, and it
        ' needs a primary key or unique column in the selected table to do so.
        oBuilder = New SqlClient.SqlCommandBuilder(oDataAdapter)
        ' For a default table this fill returns only the row with ID 1, which is overwritten from
        ' Access and saved through the adapter. Otherwise the table was just emptied, so the fill
        ' yields the schema with no rows.
        oDataAdapter.Fill(oDataSetTmp, sTableName)
        Dim oDataTable As DataTable
        oDataTable = oDataSetTmp.Tables(sTableName)
        ' Index of the last SQL Server column. iColFlag holds one Access reader ordinal per
        ' column.
        Dim iColMaxIndex As Integer = oDataTable.Columns.Count - 1

        Dim iColFlag() As Integer
        ReDim iColFlag(iColMaxIndex)
        Dim oStopW As System.Diagnostics.Stopwatch
        Dim oSpan As TimeSpan
        oStopW = New System.Diagnostics.Stopwatch
        oStopW.Start()

        ' Counts all Access rows, including ID 1 for a default table.
        oCmdSource.CommandText = "Select Count(*) as C1 From " & sTableName
        Dim iCount As Integer

        iCount = oCmdSource.ExecuteScalar

        sLog = "正在导入表：" & sTableName & ",需要处理的行数：" & iCount & "。 "
        SetTip(sLog)

        ' When Access has no rows, a default table's row 1 keeps its SQL Server values.
        If iCount = 0 Then
            sLog = sLog & "无需导入数据。"
            AddLog(sLog)
            Exit Sub
        End If

        If bDefaultTable Then
            oCmdSource.CommandText = "Select * From " & sTableName & " Where " & sIDName & " = 1"
        Else
            oCmdSource.CommandText = "Select * From " & sTableName
        End If

        Dim oReader As OleDb.OleDbDataReader
        Dim sColName As String
        Dim iAccessColIndex As Integer
        ' For a default table this reader holds only Access row 1. The other rows are read by a
        ' second reader further down.
        oReader = oCmdSource.ExecuteReader
        ' Maps each SQL Server column to a reader ordinal by name. The table's own ID column gets
        ' -1 and is not read from Access. The Access_<ID> column is fed from the Access ID column.
        ' Every other SQL Server column must exist in Access under the same name, or GetOrdinal
        ' throws.
        For i As Integer = 0 To iColMaxIndex
            sColName = oDataTable.Columns(i).ColumnName
            If sColName = sIDName Then
                ' -1 marks the ID column; the iColFlag(i) >= 0 tests below rely on it.
                iColFlag(i) = -1
            ElseIf sColName = sAccessName Then
                iColFlag(i) = oReader.GetOrdinal(sIDName)
                iAccessColIndex = iColFlag(i)
            Else
                iColFlag(i) = oReader.GetOrdinal(sColName)
            End If
        Next

        '处理默认的第一行数据（或者第二行数据）
        If bDefaultTable Then
            ' If Access has no row with ID 1, or SQL Server has none, row 1 is left as it is.
            If oReader.Read Then
                Dim aDefaultRows() As DataRow
                aDefaultRows = oDataTable.Select(sIDName & " = 1")
                If aDefaultRows.Count > 0 Then
                    For i As Integer = 0 To oDataTable.Columns.Count - 1
                        ' The Access ID is also copied into the Access_ column here, so row 1 can
                        ' be matched by UpdateTableCol like any other row.
                        If iColFlag(i) >= 0 Then aDefaultRows(0)(i) = oReader(iColFlag(i))
                    Next
                End If
            End If

            oReader.Close()
            oReader = Nothing

            '先把第一行数据导入到数据表
            oDataAdapter.Update(oDataSetTmp, sTableName)
            ' The Update above writes only changed rows, so it issues at most the one UPDATE for
            ' row 1. This count then covers the remaining Access rows, and with none the method
            ' ends here.
            oCmdSource.CommandText = "Select Count(*) as C1 From " & sTableName & " Where " & sIDName & " <> 1"
            iCount = oCmdSource.ExecuteScalar
            If iCount = 0 Then
                sLog = sLog & "无需导入数据。"
                AddLog(sLog)
                Exit Sub
            End If
            oCmdSource.CommandText = "Select * From " & sTableName & " Where " & sIDName & " <> 1"
            oReader = oCmdSource.ExecuteReader
            oDataAdapter = Nothing
            oBuilder = Nothing
            oDataSetTmp.Tables.Remove(sTableName)
            ' After the delete above, refilling with ID <> 1 gives an empty table, so the bulk
            ' copy below does not insert row 1 a second time.
            oCmdInsert.CommandText = "Select * From " & sTableName & " Where " & sIDName & " <> 1"
            oDataAdapter = New SqlClient.SqlDataAdapter(oCmdInsert)
            oBuilder = New SqlClient.SqlCommandBuilder(oDataAdapter)
            oDataAdapter.Fill(oDataSetTmp, sTableName)
            oDataTable = oDataSetTmp.Tables(sTableName)

        End If
        oStopW.Stop()
        oSpan = oStopW.Elapsed
        '通过直接引用Reader 的列顺序方式，把数据传当DataTable

        oStopW.Start()
        Dim oNewRow As DataRow
        ' Each Access row becomes one new DataRow. Values are copied by the ordinals worked out
        ' above, and DBNull values pass through unchanged.
        While oReader.Read()
            oNewRow = oDataTable.NewRow
            For i As Integer = 0 To oDataTable.Columns.Count - 1
                If iColFlag(i) >= 0 Then
                    oNewRow(i) = oReader(iColFlag(i))
                Else
                    ' The ID column is not taken from Access. The row's Access ID travels in
                    ' Access_<ID>, which UpdateTableCol later matches against.
                    oNewRow(i) = 0
                End If
            Next
            oDataTable.Rows.Add(oNewRow)
            oNewRow = Nothing
        End While
        oReader.Close()
        oReader = Nothing
        oDataTable = Nothing

        oStopW.Stop()
        oSpan = oStopW.Elapsed
        '批量插入

        oStopW.Start()
        ' The bulk copy uses its own connection, opened with the same connection string, outside
        ' the transaction-free mDBSQL commands above.
        Using oNewConn As New System.Data.SqlClient.SqlConnection(GetSQLServerConnectString)
            oNewConn.Open()
            Using bulkcpy As New SqlClient.SqlBulkCopy(oNewConn)
                ' With no column mappings, SqlBulkCopy matches columns by position. The DataTable
                ' was filled from this same SQL Server table, so its column order, including the
                ' added Access_ column, is the destination's order.
                bulkcpy.DestinationTableName = "dbo." & sTableName
                Try
                    ' If the ID column is an identity column, SqlBulkCopy without KeepIdentity
                    ' ignores the 0 set above and the server assigns new IDs. The Access ID
                    ' survives only in Access_<ID>.
                    bulkcpy.WriteToServer(oDataSetTmp.Tables(sTableName))
                Catch ex As Exception
                    ' On failure the run is stopped through mTransform, and the method returns
                    ' without writing its log line. The calling Input* method stops at its next
                    ' flag check, and TransformDB then jumps to ExitTransform.
                    MsgBox("导入数据表[" & sTableName & "]失败！" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "错误")
                    mTransform = False
                    Exit Sub
                End Try
            End Using
        End Using

        oStopW.Stop()
        oSpan = oStopW.Elapsed
        sLog = sLog & "导入数据库完毕:" & String.Format("{0:00}:{1:00}.{2:00}", oSpan.Minutes, oSpan.Seconds, oSpan.Milliseconds / 10) & "，"

        AddLog(sLog)
        oDataSetTmp.Dispose()
        oDataSetTmp = Nothing
        oBuilder = Nothing
        oDataAdapter = Nothing

    End Sub

    '转换数据库中字符串组sTableNames 中的表，信息会写入到mDBSQL数据库
    Private Function TableTransform(sTableNames() As String) As DataSet
        Dim oCmd As SqlClient.SqlCommand
        oCmd = mDBSQL.CreateCommand

        '删除除SQl Server表中数据
        For i As Integer = 0 To sTableNames.Length - 1
            ' A failed delete marks the table as missing by blanking its name in the caller's
            ' array, so the copy loop below skips it.
            Try
                oCmd.CommandText = "Delete From " & sTableNames(i)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                AddLog("表格：" & sTableNames(i) & "不存在，跳过！")
                sTableNames(i) = String.Empty
            End Try
        Next

        oCmd = Nothing

        '使用临时数据表，DataTable 先导入Access的数据，再更新到SqlServer
        '先使用一行的空表初始化DataAdapter，

        Dim oCmdInsert As SqlClient.SqlCommand
        oCmdInsert = mDBSQL.CreateCommand
        Dim oDataSetTmp As New DataSet
        Dim oCmdSource As OleDb.OleDbCommand
        oCmdSource = mDBAccess.CreateCommand
        Dim oDataAdapter As SqlClient.SqlDataAdapter
        Dim oBuilder As SqlCommandBuilder

        Dim oStopW As System.Diagnostics.Stopwatch
        Dim oSpan As TimeSpan
        oStopW = New System.Diagnostics.Stopwatch

        oCmdInsert.CommandTimeout = 500
        Dim sLog As String
        For i As Integer = 0 To sTableNames.Length - 1

            If sTableNames(i).Length > 0 Then
                ' Reset for each table, so each log line shows that table's own time.
                oStopW.Reset()
                oStopW.Start()
                oCmdSource.CommandText = "Select Count(*) as C1 From " & sTableNames(i)
                Dim iCount As Integer
                iCount = oCmdSource.ExecuteScalar

                sLog = "正在导入表：" & sTableNames(i) & "，需要处理的行数：" & iCount & "。"
                SetTip(sLog)

                ' A table with no Access rows stays empty, since it was already cleared above.
                If iCount > 0 Then
                    oCmdInsert.CommandText = "Select * From " & sTableNames(i)
                    oDataAdapter = New SqlClient.SqlDataAdapter(oCmdInsert)
                    oBuilder = New SqlClient.SqlCommandBuilder(oDataAdapter)
                    ' This runs after the delete above, so the table holds only the schema and the
                    ' new rows come solely from Access.
                    oDataAdapter.Fill(oDataSetTmp, sTableNames(i))
                    Dim oDataTable As DataTable
                    oDataTable = oDataSetTmp.Tables(sTableNames(i))

                    ' 字段的名称对应数据表oDataTable 的对应位置   
                    Dim iColFlag() As Integer
                    ReDim iColFlag(oDataTable.Columns.Count - 1)
                    oCmdSource.CommandText = "Select * From " & sTableNames(i)
                    Dim oReader As OleDb.OleDbDataReader
                    oReader = oCmdSource.ExecuteReader
                    For k As Integer = 0 To oDataTable.Columns.Count - 1
                        ' Every SQL Server column must exist in Access under the same name, or
                        ' GetOrdinal throws. Columns that exist only in Access are ignored.
                        iColFlag(k) = oReader.GetOrdinal(oDataTable.Columns(k).ColumnName)
                    Next

                    oStopW.Stop()
                    oSpan = oStopW.Elapsed
                    '通过直接引用Reader 的列顺序方式，把数据传当DataTable

                    oStopW.Start()
                    Dim oNewRow As DataRow
                    While oReader.Read()
                        oNewRow = oDataTable.NewRow
                        For j As Integer = 0 To oDataTable.Columns.Count - 1
                            oNewRow(j) = oReader(iColFlag(j))
                        Next
                        oDataTable.Rows.Add(oNewRow)
                        oNewRow = Nothing
                    End While
                    oReader.Close()
                    oReader = Nothing
                    oDataTable = Nothing

                    oStopW.Stop()
                    oSpan = oStopW.Elapsed
                    '批量插入

                    oStopW.Start()
                    Using oNewConn As New System.Data.SqlClient.SqlConnection(GetSQLServerConnectString)
                        oNewConn.Open()
                        Using bulkcpy As New SqlClient.SqlBulkCopy(oNewConn)
                            bulkcpy.DestinationTableName = "dbo." & sTableNames(i)
                            Try
                                bulkcpy.WriteToServer(oDataSetTmp.Tables(sTableNames(i)))
                            Catch ex As Exception
                                MsgBox("导入数据表[" & sTableNames(i) & "]失败！" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "错误")
                                mTransform = False
                                ' A failed copy ends the whole list. Later tables stay emptied but
                                ' are not filled, and mTransform makes the caller stop at its next
                                ' check.
                                Return oDataSetTmp
                            End Try
                        End Using
                    End Using

                    oStopW.Stop()
                    oSpan = oStopW.Elapsed
                    sLog = sLog & "导入数据库完毕:" & String.Format("{0:00}:{1:00}.{2:00}", oSpan.Minutes, oSpan.Seconds, oSpan.Milliseconds / 10) & "。"
                    ' Drops the copied rows before moving to the next table, so only one table's
                    ' data is held in memory at a time.
                    oDataSetTmp.Tables.Remove(sTableNames(i))
                Else
                    oStopW.Stop()
                    oSpan = oStopW.Elapsed
                    sLog = sLog & "无需导入数据:" & String.Format("{0:00}:{1:00}.{2:00}", oSpan.Minutes, oSpan.Seconds, oSpan.Milliseconds / 10)
                End If
                AddLog(sLog)
            End If
        Next
        oBuilder = Nothing
        oDataAdapter = Nothing
        Return oDataSetTmp
    End Function

    '检查两个数据库的版本是否相同
    Private Function CheckDBVer() As Boolean
        ' Reads the DataBaseVer row of SystemInfo in both databases and compares the decoded
        ' values. Each side gets a binary(200) copy of SystemValue so the value can be read with
        ' GetBytes, and GetSystemInfo turns those bytes into text.
        Dim sSQL As String = String.Empty
        Dim oCmdAccess As OleDb.OleDbCommand
        Dim oCmdSQL As SqlClient.SqlCommand
        Dim oReaderA As OleDb.OleDbDataReader
        Dim oReaderS As SqlClient.SqlDataReader
        Dim iIndex As Integer
        Dim iLength As Integer
        Dim iDataBaseVerA As Integer '数据库版本
        Dim iDataBaseVerS As Integer '数据库版本
        Dim btValue() As Byte

        oCmdAccess = mDBAccess.CreateCommand
        ' SystemValueByte is added to both databases so the version value can be read as raw
        ' bytes. It is dropped again on a mismatch, and by DeleteTmpCol on the SQL Server side.
        If Not CheckTableCol(oCmdAccess, "SystemInfo", "SystemValueByte") Then
            '创建一个与SystemValue相同的binary(200)字段
            sSQL = "ALTER TABLE [SystemInfo] ADD [SystemValueByte] binary(200)"
            oCmdAccess.CommandText = sSQL
            oCmdAccess.ExecuteNonQuery()
        End If
        '复制值到又创建的列
        sSQL = "Update  [SystemInfo] Set [SystemValueByte]=[SystemValue]"
        ' Refreshes the byte copy on every run, whether the column was just added or left from
        ' before.
        oCmdAccess.CommandText = sSQL
        oCmdAccess.ExecuteNonQuery()

        '查找ACCESS版本信息
        sSQL = "Select * from SystemInfo where SystemKey = 'DataBaseVer'"
        oCmdAccess.CommandText = sSQL
        oReaderA = oCmdAccess.ExecuteReader
        iIndex = oReaderA.GetOrdinal("SystemValueByte")
        ' With no DataBaseVer row, the version stays 0.
        If oReaderA.Read Then
            ' The array has 401 bytes, so the index iLength that GetSystemInfo reads is always
            ' inside it. Every byte past the data read is still zero.
            ReDim btValue(400)
            ' The column is binary(200), so at most 200 of the 399 requested bytes come back.
            ' iLength is the count actually read.
            iLength = oReaderA.GetBytes(iIndex, 0, btValue, 0, 399)
            iDataBaseVerA = GetSystemInfo(btValue, iLength)
        End If
        oReaderA.Close()
        oReaderA = Nothing


        '查找SQL Server 版本信息
        oCmdSQL = mDBSQL.CreateCommand
        If Not CheckTableCol(oCmdSQL, "SystemInfo", "SystemValueByte") Then
            '创建一个与SystemValue相同的binary(200)字段
            sSQL = "ALTER TABLE [SystemInfo] ADD [SystemValueByte] binary(200)"
            oCmdSQL.CommandText = sSQL
            oCmdSQL.ExecuteNonQuery()
        End If
        '复制值到又创建的列
        sSQL = "Update  [SystemInfo] Set [SystemValueByte]=cast([SystemValue] as binary(200))"
        ' SQL Server needs the explicit cast to binary(200), which pads the value with zero bytes
        ' up to 200.
        oCmdSQL.CommandText = sSQL
        oCmdSQL.ExecuteNonQuery()


        sSQL = "Select * from SystemInfo  where SystemKey = 'DataBaseVer'"
        oCmdSQL.CommandText = sSQL
        oReaderS = oCmdSQL.ExecuteReader
        iIndex = oReaderS.GetOrdinal("SystemValueByte")
        If oReaderS.Read Then
            ReDim btValue(400)
            iLength = oReaderS.GetBytes(iIndex, 0, btValue, 0, 399)
            iDataBaseVerS = GetSystemInfo(btValue, iLength)
        End If
        oReaderS.Close()
        oReaderS = Nothing
        ' If neither database has a DataBaseVer row, both versions stay 0 and compare as equal.
        Return iDataBaseVerS = iDataBaseVerA
    End Function

    ''' <summary>
    ''' Reads a value stored as a leading zero byte followed by single-byte characters, ending at
    ''' the next zero byte. Example: {0, 65, 66, 0} gives "AB". Any other first byte gives an empty
    ''' result.
    ''' </summary>
    Private Function GetSystemInfo(bValue() As Byte, iMaxLen As Integer) As String
        Dim result As String = String.Empty
        ' The loop reads up to index iMaxLen inclusive. When 200 bytes were read, index 200 is the
        ' first unfilled byte and is zero, so the loop stops there at the latest.
        If bValue(0) = 0 Then
            For i As Integer = 1 To iMaxLen
                If bValue(i) = 0 Then Exit For
                ' Chr maps each byte through the current code page; values below 128 give the
                ' ASCII character.
                result = result & Chr(bValue(i))
            Next
        End If
        GetSystemInfo = result
    End Function

End Class
