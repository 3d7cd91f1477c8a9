''' <summary>
''' Clicks the Access connect button on a freshly made sample file and on an absent path, and checks
''' the first message box each click raises.
''' </summary>
Public Class AccessTests
    <Fact>
    Public Sub TestOnTheSampleCountsCardList()
        Using oSample As New Sample, oDriver As New FormDriver
            oDriver.Form.TxtAccessPath.Text = oSample.AccessPath
            Assert.Equal("连接数据库完毕！", oDriver.Click(oDriver.Form.ButConnect))
        End Using
    End Sub

    <Fact>
    Public Sub TestOnAMissingFileFailsAndCreatesNothing()
        Using oSample As New Sample, oDriver As New FormDriver
            Dim sPath = Path.Combine(oSample.Folder, "missing.mdb")
            oDriver.Form.TxtAccessPath.Text = sPath
            Assert.StartsWith("连接数据库失败！" & vbCrLf, oDriver.Click(oDriver.Form.ButConnect))
            ' Connecting must leave no new file behind at the absent path.
            Assert.False(File.Exists(sPath))
        End Using
    End Sub
End Class
