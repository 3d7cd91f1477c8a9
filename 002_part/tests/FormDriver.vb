' Test helper: shows FrmDB, answers every MsgBox box it raises (on the UI thread or the worker
' thread) and keeps the boxes' texts, as a user reading and clicking them would.
Friend Class FormDriver
    Implements IDisposable

    Public ReadOnly Form As New FrmDB
    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.Yes
    Private ReadOnly mAnswered As New HashSet(Of Form)
    Private WithEvents mTimer As New Timer With {.Interval = 50}

    Public Sub New()
        Form.Show()
        mTimer.Start()
    End Sub

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        For Each oBox As Form In Application.OpenForms.Cast(Of Form).ToList()
            Dim oText = oBox.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If oText Is Nothing OrElse Not oBox.Visible OrElse Not mAnswered.Add(oBox) Then Continue For
            Messages.Add(CStr(oText.GetValue(oBox)))
            Dim oButtons = oBox.Controls.OfType(Of Button)()
            Dim oButton = If(oButtons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = Answer.ToString()), oButtons.First())
            oBox.BeginInvoke(Sub() oButton.PerformClick())
        Next
    End Sub

    ' Clicks a button of the form and returns the text of the first box that follows.
    Public Function Click(oButton As Button) As String
        Dim iSeen As Integer = Messages.Count
        oButton.PerformClick()
        WaitFor(Function() Messages.Count > iSeen)
        Return Messages(iSeen)
    End Function

    ' Pumps messages until the condition holds (at most five minutes).
    Public Sub WaitFor(bDone As Func(Of Boolean))
        Dim oClock = Stopwatch.StartNew()
        Do Until bDone()
            If oClock.Elapsed.TotalMinutes > 5 Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
        Form.Dispose()
    End Sub
End Class
