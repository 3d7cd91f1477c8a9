''' <summary>
''' Points the form's SQL Server test button at a server that Sample starts over a fresh sample, and
''' checks the first box raised for a good login, a wrong password and an unknown database.
''' </summary>
Public Class SqlServerTests
    <Fact>
    Public Sub TestOnTheSampleDatabaseCountsCardList()
        Using oSample As New Sample, oDriver As New FormDriver
            oDriver.Form.TxtSQLPath.Text = oSample.StartServer()
            oDriver.Form.TxtDataBaseName.Text = "door"
            Assert.Equal("连接测试正常！", oDriver.Click(oDriver.Form.ButTestConnectSQL))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordAndUnknownDatabaseFail()
        Using oSample As New Sample, oDriver As New FormDriver
            With oDriver.Form
                .TxtSQLPath.Text = oSample.StartServer()
                .TxtDataBaseName.Text = "door"
                .TxtDBPassword.Text = "wrong"
                Assert.StartsWith("测试连接数据库失败！" & vbCrLf & "Login failed", oDriver.Click(.ButTestConnectSQL))
                ' Restoring the password leaves the database name as the only cause of the second
                ' failure.
                .TxtDBPassword.Text = "123"
                .TxtDataBaseName.Text = "nosuch"
                Assert.StartsWith("测试连接数据库失败！" & vbCrLf & "Cannot open database", oDriver.Click(.ButTestConnectSQL))
            End With
        End Using
    End Sub
End Class
