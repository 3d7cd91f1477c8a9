<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FrmDBTests
    <Fact>
    Public Sub StartsWithTitleAndIcon()
        Using oDriver As New FormDriver
            Assert.True(oDriver.Form.Visible)
            Assert.Equal("数据迁移工具 v6.21 2015年04月17日", oDriver.Form.Text)
            Assert.Equal(New Drawing.Size(16, 16), oDriver.Form.Icon.Size)
        End Using
    End Sub

    <Fact>
    Public Sub WindowsSignInHidesUserAndPassword()
        Using oDriver As New FormDriver
            With oDriver.Form
                .RadWindow.Checked = True
                ' Or joins the four flags, so a single control still visible fails the check; the
                ' And below needs all four shown.
                Assert.False(.TxtDBUser.Visible Or .TxtDBPassword.Visible Or .LblDBUser.Visible Or .LblDBPassword.Visible)
                .RadSQLUser.Checked = True
                Assert.True(.TxtDBUser.Visible And .TxtDBPassword.Visible And .LblDBUser.Visible And .LblDBPassword.Visible)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub EmptyFieldsAreRefusedBeforeAnyConnection()
        Using oDriver As New FormDriver
            With oDriver.Form
                ' Only the database name is cleared, and the other fields keep the values the form
                ' starts with, so each of the three buttons refuses with its own message.
                .TxtDataBaseName.Text = String.Empty
                Assert.Equal("没有选择Access数据库！", oDriver.Click(.ButConnect))
                Assert.Equal("请输入数据库连接信息！", oDriver.Click(.ButTestConnectSQL))
                Assert.Equal("请输入或选择数据库连接信息！", oDriver.Click(.BuTransform))
                ' After the refusals the form is not left locked: the caption, the editable paths
                ' and the enabled connect button are as before.
                Assert.Equal("转换", .BuTransform.Text)
                Assert.False(.TxtSQLPath.ReadOnly Or .TxtAccessPath.ReadOnly)
                Assert.True(.ButConnect.Enabled)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub NoToTheConfirmationLeavesTheFormAsItWas()
        ' With Answer set to No, the driver clicks No on the confirmation box instead of Yes.
        Using oDriver As New FormDriver With {.Answer = DialogResult.No}
            With oDriver.Form
                ' Non-empty values are enough to get past the empty-field checks to the
                ' confirmation box.
                .TxtAccessPath.Text = "door.mdb"
                .TxtDataBaseName.Text = "door"
                Assert.StartsWith("此操作将会覆盖SQL Server数据库中的原有数据", oDriver.Click(.BuTransform))
                Assert.Equal("转换", .BuTransform.Text)
                Assert.False(.TxtSQLPath.ReadOnly)
                ' The status label still shows its idle text, so no run was started.
                Assert.Equal("待机", .LblTip.Text)
            End With
        End Using
    End Sub
End Class
