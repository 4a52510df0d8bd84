Imports System.Threading
Imports solneria.RLIAsyncLib

' R1 under Xvfb: the form is shown modally and driven by a timer that clicks its buttons.
Public Class RLIAsyncLibTests
    ' Shows the form; each tick hands the Cancel button to pv_OnTick and, once that returns True and
    ' the result label shows, clicks Continue. After 15 seconds the form is closed by force.
    Private Shared Function RunForm(pv_Async As clsiFrmAsync, pv_OnTick As Func(Of Button, Boolean)) As String
        pv_Async.InitForm()
        Dim myForm As Form = pv_Async.m_frmAsync
        Dim myResult As Label = myForm.Controls.OfType(Of Label)().Single()
        Dim myButtons As List(Of Button) = myForm.Controls.OfType(Of Button)().ToList()
        Dim myTicks As Integer = 0
        Using myTimer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler myTimer.Tick, Sub()
                                         myTicks += 1
                                         If pv_OnTick(myButtons.Single(Function(b) b.Text = "Cancel")) And myResult.Visible Then
                                             myButtons.Single(Function(b) b.Text = "Continue").PerformClick()
                                         End If
                                         If myTicks = 150 Then myForm.Close()
                                     End Sub
            myTimer.Start()
            myForm.ShowDialog()
        End Using
        Assert.True(myTicks < 150, "Continue did not close the form")
        Assert.False(myForm.Visible)
        Return myResult.Text
    End Function

    <Fact>
    Public Sub R1_HandlerRunsElapsedShowsContinueCloses()
        Dim myToken As CancellationToken = Nothing
        Using myAsync As New clsiFrmAsync("Working", False)
            AddHandler myAsync.iPerformLongOperation, Sub(ct)
                                                          myToken = ct
                                                          Thread.Sleep(300)
                                                      End Sub
            ' Cancel is hidden when not allowed, so clicking it leaves the token alone.
            Dim myText As String = RunForm(myAsync, Function(b)
                                                        b.PerformClick()
                                                        Return True
                                                    End Function)
            Assert.True(myToken.CanBeCanceled)
            Assert.False(myToken.IsCancellationRequested)
            Assert.StartsWith("Finished after ", myText)
            Assert.EndsWith(" seconds", myText)
            Assert.InRange(Double.Parse(myText.Substring(15).Replace(" seconds", "")), 0.3, 10)
        End Using
    End Sub

    <Fact>
    Public Sub R1_CancelStopsBeginAsyncProcess()
        Dim myReports As New List(Of Integer)
        Dim myOutcome As String = Nothing
        Using myAsync As New clsiFrmAsync("Working", True)
            AddHandler myAsync.iPerformLongOperation,
                Async Sub(ct)
                    ' A Cancel that lands while the next step waits to start throws instead of returning.
                    Try
                        myOutcome = Await myAsync.BeginAsyncProcess(ct, New Progress(Of Integer)(Sub(i) myReports.Add(i)))
                    Catch ex As OperationCanceledException
                        myOutcome = "canceled"
                    End Try
                End Sub
            Dim myText As String = RunForm(myAsync, Function(b)
                                                        If myReports.Count > 1 Then b.PerformClick()
                                                        Return myOutcome IsNot Nothing
                                                    End Function)
            Assert.Equal("canceled", myOutcome)
            ' The time shown covers the Async Sub handler to its end: at least two steps of 200 ms.
            Assert.InRange(Double.Parse(myText.Substring(15).Replace(" seconds", "")), 0.4, 10)
            Assert.InRange(myReports.Count, 2, 10)
            Assert.Equal(0, myReports(0))
            ' The form's bar shows the last reported step of its 0 to 10.
            Dim myBar As ProgressBar = myAsync.m_frmAsync.Controls.OfType(Of ProgressBar)().Single()
            Assert.Equal(myReports.Last(), myBar.Value)
            Assert.Equal(10, myBar.Maximum)
            ' Left alone, the process runs to its end.
            Assert.Equal("someString", Task.Run(Function() myAsync.BeginAsyncProcess(CancellationToken.None, New Progress(Of Integer))).Result)
        End Using
    End Sub
End Class
