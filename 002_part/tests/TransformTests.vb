''' <summary>
''' Runs the whole migration through the form against the sample pair: door.mdb on the Access side
''' and door.db behind the server that Sample starts. A test may first alter either file with
''' Sample.Scalar and then calls Transform, which confirms the overwrite box and pumps messages
''' until the button is back to its idle caption. Results are read straight from both files: row
''' counts, renumbered IDs with the references that must follow them, and helper columns that must
''' not remain. Further cases cover a stop, a failed bulk copy, a missing table, a version mismatch
''' and an unreachable server.
''' </summary>
Public Class TransformTests
    Private Const Confirm As String = "此操作将会覆盖SQL Server数据库中的原有数据，进行操作前，请SQL Server备份数据库，请确认是否进行？"
    ''' <summary>
    ''' Counts the columns, over every table of a file, that are named TmpFlag or SystemValueByte or
    ''' that start with Access followed by at least one character (the underscore in Like matches
    ''' any one character); 0 means none is left.
    ''' </summary>
    Private Const TempColumns As String = "Select count(*) From sqlite_master m, pragma_table_info(m.name) p Where m.type = 'table' And (p.name Like 'Access_%' Or p.name In ('TmpFlag', 'SystemValueByte'))"

    ' Fills the form for the sample, clicks 转换, confirms and waits for the end of the run; returns
    ' the run's first box, if any.
    Private Shared Function Transform(oSample As Sample, oDriver As FormDriver, sAddress As String, Optional bStop As Boolean = False) As String
        With oDriver.Form
            .TxtAccessPath.Text = oSample.AccessPath
            .TxtSQLPath.Text = sAddress
            .TxtDataBaseName.Text = "door"
            ' Click returns the first box after the click, which must be the overwrite
            ' confirmation; the driver answers it with Yes unless Answer was changed.
            Assert.Equal(Confirm, oDriver.Click(.BuTransform))
            ' Clicking the button again right after confirming is how a stop is requested.
            If bStop Then .BuTransform.PerformClick()
            ' The button enabled again with its idle caption is what the tests take as the end of
            ' the run, whether it finished, was stopped or failed.
            oDriver.WaitFor(Function() .BuTransform.Enabled AndAlso .BuTransform.Text = "转换")
            Assert.False(.TxtSQLPath.ReadOnly)
            ' Messages(0) is the confirmation, so index 1 is the run's own first box;
            ' ElementAtOrDefault gives Nothing when the run raised none.
            Return oDriver.Messages.ElementAtOrDefault(1)
        End With
    End Function

    Private Shared Function NewID(oSample As Sample, sTable As String, sIDName As String, sName As String) As Long
        ' Looks up one ID column of the door.db row with this Name; the name is put straight into
        ' the SQL between quotes.
        Return CLng(oSample.Scalar("door.db", "Select " & sIDName & " From " & sTable & " Where Name = '" & sName & "'"))
    End Function

    <Fact>
    Public Sub TransformMigratesTheSampleRenumbered()
        Using oSample As New Sample, oDriver As New FormDriver
            ' An earlier run left its copy of SystemValue in the Access file, since then changed.
            oSample.Scalar("door.mdb", "Alter Table SystemInfo Add SystemValueByte binary(200)")
            ' Replace makes this copy differ from the current SystemValue, so the CompanyName
            ' check below shows which of the two reached the server.
            oSample.Scalar("door.mdb", "Update SystemInfo Set SystemValueByte = Replace(SystemValue, 'Access', 'Old')")
            Assert.Equal("数据转换完毕！", Transform(oSample, oDriver, oSample.StartServer()))
            Using oTables As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & oSample.AccessPath)
                oTables.Open()
                Dim oReader = New Mono.Data.Sqlite.SqliteCommand("Select name From sqlite_master Where type = 'table' And name <> 'sqlite_sequence'", oTables).ExecuteReader()
                While oReader.Read()
                    ' Each query yields text such as name=count, so a mismatch between the files
                    ' names the table that differs.
                    Dim sCount = "Select '" & oReader.GetString(0) & "=' || count(*) From " & oReader.GetString(0)
                    Assert.Equal(oSample.Scalar("door.mdb", sCount), oSample.Scalar("door.db", sCount))
                End While
            End Using
            ' Each pair checks that a reference was rewritten to the new ID of the row it points
            ' to: for example, Personnel 12's DepartmentID must equal Department 6's new DeptID.
            Assert.Equal(NewID(oSample, "Department", "DeptID", "Department 6"), NewID(oSample, "Personnel", "DepartmentID", "Personnel 12"))
            Assert.Equal(NewID(oSample, "Department", "DeptID", "Department 4"), NewID(oSample, "Department", "ParentID", "Department 6"))
            Assert.Equal(NewID(oSample, "Location", "LctnID", "Location 3"), NewID(oSample, "Location", "ParentID", "Location 5"))
            Assert.Equal(NewID(oSample, "Personnel", "PersonnelID", "Personnel 15"), NewID(oSample, "CardList", "PersonnelID", "CardList"))
            ' Personnel 15's ID must differ from 15, so the checks above cannot pass just because
            ' nothing was renumbered.
            Assert.NotEqual(15L, NewID(oSample, "Personnel", "PersonnelID", "Personnel 15"))
            Assert.Equal(NewID(oSample, "Elevators", "ElevatorID", "Elevators 12"), NewID(oSample, "ElevatorRecord", "ElevatorID", "ElevatorRecord"))
            Assert.Equal(1L, NewID(oSample, "UserList", "UserID", "UserList 1"))
            ' The server value reads Access padded with spaces to 200 characters, not the Old
            ' copy.
            Assert.Equal("Access".PadRight(200), oSample.Scalar("door.db", "Select SystemValue From SystemInfo Where SystemKey = 'CompanyName'"))
            Assert.Equal(0L, oSample.Scalar("door.db", TempColumns))
            With oDriver.Form
                Assert.StartsWith("数据迁移完毕，总耗时：", .TxtLog.Text)
                Assert.Contains("更新表：[CardList] 中字段 [PersonnelID]", .TxtLog.Text)
                ' 11 is the bar's value after a finished run; the stop test expects less.
                Assert.Equal(11, .Psbar.Value)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub StopEndsTheRunBetweenSteps()
        Using oSample As New Sample, oDriver As New FormDriver
            ' Stopped right after confirming, the run raises no box of its own, so Transform
            ' returns Nothing.
            Assert.Null(Transform(oSample, oDriver, oSample.StartServer(), True))
            Assert.StartsWith("数据迁移未完成", oDriver.Form.LblTip.Text)
            Assert.True(oDriver.Form.Psbar.Value < 11)
            ' ElevatorRecord, which a full run fills with one row, stays empty.
            Assert.Equal(0L, oSample.Scalar("door.db", "Select count(*) From ElevatorRecord"))
            Assert.Equal(0L, oSample.Scalar("door.db", TempColumns))
        End Using
    End Sub

    ' The Access table holds a value twice that SQL Server keeps unique: MultiVerify goes through
    ' the renumbering copy, CardList through the plain one.
    <Theory>
    <InlineData("MultiVerify", "DoorID")>
    <InlineData("CardList", "Name")>
    Public Sub FailedBulkCopyStopsTheRun(sTable As String, sColumn As String)
        Using oSample As New Sample, oDriver As New FormDriver
            ' Copies every row's value of the column back into the same table, so each value now
            ' appears twice.
            oSample.Scalar("door.mdb", "Insert Into " & sTable & " (" & sColumn & ") Select " & sColumn & " From " & sTable)
            ' The unique index on the server side makes the bulk copy of the doubled values fail.
            oSample.Scalar("door.db", "Create Unique Index Unique" & sColumn & " On " & sTable & " (" & sColumn & ")")
            Assert.StartsWith("导入数据表[" & sTable & "]失败！", Transform(oSample, oDriver, oSample.StartServer()))
            ' Only the confirmation and the failure box appear, so no later step raised anything.
            Assert.Equal(2, oDriver.Messages.Count)
            Assert.StartsWith("数据迁移未完成", oDriver.Form.LblTip.Text)
            Assert.Equal(0L, oSample.Scalar("door.db", "Select count(*) From ElevatorRecord"))
            Assert.Equal(0L, oSample.Scalar("door.db", TempColumns))
        End Using
    End Sub

    <Fact>
    Public Sub MissingElevatorTableIsSkipped()
        Using oSample As New Sample, oDriver As New FormDriver
            ' The run must go on without ElevatorPorts on the server side and still copy
            ' ElevatorRecord.
            oSample.Scalar("door.db", "Drop Table ElevatorPorts")
            Assert.Equal("数据转换完毕！", Transform(oSample, oDriver, oSample.StartServer()))
            Assert.Equal(1L, oSample.Scalar("door.db", "Select count(*) From ElevatorRecord"))
        End Using
    End Sub

    <Fact>
    Public Sub DifferentVersionsMigrateNothing()
        Using oSample As New Sample, oDriver As New FormDriver
            ' Setting another DataBaseVer on the server makes the two versions differ.
            oSample.Scalar("door.db", "Update SystemInfo Set SystemValue = '" & ChrW(&H3600) & "3' Where SystemKey = 'DataBaseVer'")
            Assert.Equal("两种数据库的版本不同，请使用门禁软件分别登陆一次两种数据库。", Transform(oSample, oDriver, oSample.StartServer()))
            ' Pumps messages until neither file has any helper column left.
            oDriver.WaitFor(Function() oSample.Scalar("door.mdb", TempColumns) = 0 AndAlso oSample.Scalar("door.db", TempColumns) = 0)
            ' The server's UserList is as it was: user 1 is still sqladmin and there are two rows.
            Assert.Equal("sqladmin", oSample.Scalar("door.db", "Select Name From UserList Where UserID = 1"))
            Assert.Equal(2L, oSample.Scalar("door.db", "Select count(*) From UserList"))
        End Using
    End Sub

    <Fact>
    Public Sub UnreachableServerUnlocksTheForm()
        Using oSample As New Sample, oDriver As New FormDriver
            ' The connection to port 1 on the loopback address is expected to fail; Transform's
            ' own wait and read-only check then show that the form was unlocked.
            Assert.StartsWith("连接数据库时发生错误！", Transform(oSample, oDriver, "127.0.0.1,1"))
        End Using
    End Sub
End Class
