Imports System.Threading
Imports System.Windows.Forms

Public Module iFormInterface

    'Class to interact with a form (a form dedicated for this)
    Public Class clsiFrmAsync
        Implements IFormInterface_Async, IDisposable
        Public Shadows Event iPerformLongOperation(ByVal ct As CancellationToken) Implements IFormInterface_Async.iPerformLongOperation
        Private disposed As Boolean = False

        ''' <summary>
        ''' WithEvents lets the Handles clauses below attach to these objects.
        ''' </summary>
        Public WithEvents m_frmAsync As New Form()
        Private m_ProgressBar As New ProgressBar()
        Private WithEvents m_cmdOK As New Button()
        Private WithEvents m_cmdCancel As New Button()
        Private m_lblResults As New Label()
        Private sw As New Diagnostics.Stopwatch()
        ''' <summary>
        ''' There is one source per instance, and once cancelled it stays cancelled, so every later
        ''' run gets a cancelled token.
        ''' </summary>
        Private m_myToken As New CancellationTokenSource()
        Private m_myProgress As Progress(Of Integer)
        Private m_Handlers As HandlersContext
        Private m_Counter As Integer = 0
        Private m_Text As String = ""
        Private m_bolAllowCancel As Boolean = False

        Public Sub New(ByVal pv_strText As String, ByVal pv_bolAllowCancel As Boolean)
            'Sub to create instance
            'used variables
            m_Text = pv_strText
            m_bolAllowCancel = pv_bolAllowCancel
        End Sub

        Private Async Sub frmAsync_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_frmAsync.Shown
            'Sub which run when the form has been shown
            m_ProgressBar.Value = 0
            m_Counter = 0

            Await startProgressBar(m_myToken)
        End Sub

        Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cmdCancel.Click
            'Sub to cancel a task using the cancellationtoken
            If Not m_myToken Is Nothing Then
                ' This only signals; work stops where a handler checks the token.
                m_myToken.Cancel()
            End If
        End Sub

        Private Sub cmdContinue_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cmdOK.Click
            'Sub to continue
            m_frmAsync.Close()
        End Sub
        ''' <summary>
        ''' Must run before the form is shown, since Shown expects the controls to be in place.
        ''' </summary>
        Public Sub InitForm()
            'Sub to initialize the form
            With m_frmAsync
                .Text = m_Text
                .Width = 400
                .Height = 150
                .DockPadding.All = 10
                .StartPosition = FormStartPosition.CenterParent
                .WindowState = FormWindowState.Normal
                .FormBorderStyle = FormBorderStyle.FixedDialog
                .MinimizeBox = False
                .MaximizeBox = False
                ' With no title-bar buttons, Continue (shown at the end) is the on-form way to close.
                .ControlBox = False
            End With

            With m_frmAsync																				'Build a progress bar
                .Controls.Add(m_ProgressBar)
            End With
            m_myProgress = New Progress(Of Integer)(AddressOf ReportProgress)
            With m_ProgressBar
                ' 400 - 50 gives a 350-pixel bar.
                .Width = m_frmAsync.Width - 50
                .Left = 10
                .Top = 5
                .Minimum = 0
                ' BeginAsyncProcess reports steps 0 to 10; a Value outside them throws ArgumentOutOfRangeException.
                .Maximum = 10
            End With

            With m_frmAsync																				'Build cancel and continue buttons
                .Controls.Add(m_cmdOK)
            End With
            With m_cmdOK
                .Location = New Point(m_ProgressBar.Left + 130, m_ProgressBar.Bottom + 25)
                .Text = "Continue"
                .Width = 75
                .Height = 25
                .Hide()
            End With

            With m_frmAsync
                .Controls.Add(m_cmdCancel)
            End With
            With m_cmdCancel
                ' Placed 25 pixels right of Continue, on the same row.
                .Location = New Point(m_cmdOK.Right + 25, m_cmdOK.Top)
                .Text = "Cancel"
                .Width = 50
                .Height = 25
                If m_bolAllowCancel Then
                    .Show()
                Else
                    .Hide()
                End If
            End With

            With m_frmAsync
                .Controls.Add(m_lblResults)
            End With
            With m_lblResults
                .AutoSize = True
                .Location = New Point(m_cmdOK.Left, m_cmdOK.Bottom + 15)
                .Font = New System.Drawing.Font("Microsoft Sans Serif", 8, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
                .Text = "no results"
                .Hide()
            End With

        End Sub

        Public Async Function startProgressBar(ByVal ct As CancellationTokenSource) As Task
            'start the longoperation

            'Timer start
            sw.Restart()


            ' Running on the UI scheduler lets handlers touch controls directly. A handler that
            ' never awaits freezes the form, so Cancel cannot be clicked meanwhile. If the token
            ' is already cancelled before the start, the Await throws OperationCanceledException.
            Await Task.Factory.StartNew(Sub()
                                            PerformLongOperation(ct.Token)												'Calling the continuous processes
                                        End Sub, ct.Token, TaskCreationOptions.None, TaskScheduler.FromCurrentSynchronizationContext())  'Task Scheduler with current SynchronizationContext to avoid Cross Thread Operation
            'wait for the Async Sub handlers to end
            Await m_Handlers.Done.Task

            'Timer stop
            sw.Stop()

            m_lblResults.Text = "Finished after " & sw.Elapsed().TotalSeconds & " seconds"
            m_lblResults.Show()
            m_cmdOK.Show()
        End Function

        ''' <summary>
        ''' Eleven steps (0 to 10) of about 200 ms each take roughly 2.2 seconds in all.
        ''' Cancellation is checked after each report. If the token is already cancelled when a step
        ''' starts, the Await throws OperationCanceledException instead of returning "canceled".
        ''' </summary>
        Public Async Function BeginAsyncProcess(ByVal ct As CancellationToken, ByVal myProgress As IProgress(Of Int32)) As Task(Of String)
            'function for the continuous processes

            For i As Int32 = 0 To 10
                'slow operation
                Await Task.Factory.StartNew(Sub()
                                                Threading.Thread.Sleep(200) 'performs some slow action
                                            End Sub, ct)
                'value for the progress to report it to the frontend via ReportProgress(i)
                myProgress.Report(i)
                DirectCast(m_myProgress, IProgress(Of Int32))?.Report(i)

                'cancellation Request
                If ct.IsCancellationRequested Then
                    Return "canceled"
                End If
            Next

            Return "someString"
        End Function

        Public Sub PerformLongOperation(ByVal ct As CancellationToken)
            'Sub to reach the continuous processes
            Try
                ' Handlers run one after another on the UI thread, and with no subscribers
                ' this does nothing. An Async Sub handler returns at its first Await; it is
                ' counted in m_Handlers until it ends.
                m_Handlers = New HandlersContext(SynchronizationContext.Current)
                SynchronizationContext.SetSynchronizationContext(m_Handlers)
                Try
                    RaiseEvent iPerformLongOperation(ct)
                Finally
                    SynchronizationContext.SetSynchronizationContext(m_Handlers.Inner)
                    m_Handlers.OperationCompleted()
                End Try

            Catch ex As Exception
                ' Only exceptions thrown before a handler's first Await reach this Catch.
                MessageBox.Show("Error in PerformLongOperation: " & ex.Message)
            End Try
        End Sub
        Private Sub ReportProgress(ByVal myInt As Int32)
            'Sub to display the progress bar
            m_ProgressBar.Value = myInt
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put clean-up code in Dispose(disposing As Boolean)
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' The disposed flag makes repeat calls do nothing, and disposing the form also disposes
        ''' the controls it holds.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' determine if disposing is done already
            If Me.disposed Then Return

            ' Now clean up
            If disposing Then
                If Not IsNothing(Me.m_frmAsync) Then
                    Me.m_frmAsync.Dispose()
                End If
            End If
            ' don’t dispose again
            Me.disposed = True
        End Sub
    End Class


    ''' <summary>
    ''' Passes its work on to the UI context and counts the Async Sub handlers started under it;
    ''' Done completes when the raising and every such handler have ended.
    ''' </summary>
    Friend Class HandlersContext
        Inherits SynchronizationContext
        Public ReadOnly Inner As SynchronizationContext
        Public ReadOnly Done As New TaskCompletionSource(Of Boolean)
        Private m_Count As Integer = 1

        Public Sub New(ByVal pv_Inner As SynchronizationContext)
            Inner = pv_Inner
        End Sub

        Public Overrides Sub Post(ByVal d As SendOrPostCallback, ByVal state As Object)
            Inner.Post(d, state)
        End Sub

        Public Overrides Sub Send(ByVal d As SendOrPostCallback, ByVal state As Object)
            Inner.Send(d, state)
        End Sub

        Public Overrides Sub OperationStarted()
            Interlocked.Increment(m_Count)
        End Sub

        Public Overrides Sub OperationCompleted()
            If Interlocked.Decrement(m_Count) = 0 Then Done.TrySetResult(True)
        End Sub
    End Class

    Public Interface IFormInterface_Async
        'Interface to interact with a form (the form is a longoperation result form)
        Event iPerformLongOperation(ByVal ct As CancellationToken)
    End Interface


End Module
