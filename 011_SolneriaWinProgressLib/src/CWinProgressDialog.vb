Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports Solneria.ExtensionLib.ExtensionLib

Public Enum WinProgressStyles
    Marquee = 1     'The bar runs without steps.
    Steps = 2       'Each progress report moves the bar one step of the max steps.
End Enum

Public Enum WinProgressEndStyles
    CloseOnEnd = 1  'The dialog closes itself when the sub ends.
    WaitForOk = 2   'The dialog shows the last message and an OK button that closes it.
End Enum

''' <summary>
''' A modal progress dialog. ShowProgressAsync runs a sub on BackgroundWorker, shows the text of each
''' progress report (its UserState) and returns when the dialog closes; what the sub threw comes back as a new exception with its info.
''' </summary>
Public Class CWinProgressDialog
    Inherits Form

    Public Delegate Sub SubDelegate()

    Private WithEvents m_Worker As New BackgroundWorker
    Private WithEvents cmdButton As New Button
    Private lblMessage As New Label
    Private pbProgress As New ProgressBar
    Private m_Owner As Form
    Private m_Sub As SubDelegate
    Private m_Style As WinProgressStyles
    Private m_EndStyle As WinProgressEndStyles
    Private m_Error As Exception

    Public ReadOnly Property BackgroundWorker As BackgroundWorker
        Get
            Return m_Worker
        End Get
    End Property

    Public Sub New(pv_OwnerForm As Form)
        m_Owner = pv_OwnerForm
        m_Worker.WorkerReportsProgress = True
        m_Worker.WorkerSupportsCancellation = True
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = If(pv_OwnerForm Is Nothing, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)
        ClientSize = New Size(460, 130)
        lblMessage.SetBounds(12, 12, 436, 50)
        lblMessage.AutoEllipsis = True
        pbProgress.SetBounds(12, 68, 436, 20)
        cmdButton.SetBounds(373, 96, 75, 25)
        cmdButton.Text = "Cancel"
        Controls.AddRange(New Control() {lblMessage, pbProgress, cmdButton})
    End Sub

    ''' <summary>
    ''' pv_MaxSteps is the number of progress reports that fill the bar (Steps style).
    ''' </summary>
    Public Sub ShowProgressAsync(pv_Sub As SubDelegate, pv_Title As String, pv_AllowCancel As Boolean, pv_Style As WinProgressStyles, pv_EndStyle As WinProgressEndStyles, pv_MaxSteps As Integer)
        Try
            m_Sub = pv_Sub
            m_Style = pv_Style
            m_EndStyle = pv_EndStyle
            Text = pv_Title
            cmdButton.Visible = pv_AllowCancel
            If pv_Style = WinProgressStyles.Marquee Then
                pbProgress.Style = ProgressBarStyle.Marquee
            Else
                pbProgress.Style = ProgressBarStyle.Blocks
                pbProgress.Maximum = Math.Max(1, pv_MaxSteps)
                pbProgress.Step = 1
            End If
            ShowDialog(m_Owner)
            If m_Error IsNot Nothing Then Throw New Exception(xGetExceptionInfo(m_Error, ""))
        Catch ex As Exception
            ex.Data.Add("pv_Title", pv_Title)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ' The worker starts once the dialog shows, so its reports come back on this form's thread.
    Private Sub CWinProgressDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        m_Worker.RunWorkerAsync()
    End Sub

    Private Sub m_Worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_Worker.DoWork
        m_Sub.Invoke()
    End Sub

    Private Sub m_Worker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_Worker.ProgressChanged
        lblMessage.Text = CStr(e.UserState)
        If m_Style = WinProgressStyles.Steps Then pbProgress.PerformStep()
    End Sub

    Private Sub m_Worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_Worker.RunWorkerCompleted
        m_Error = e.Error
        If m_Error IsNot Nothing Then lblMessage.Text = m_Error.Message
        pbProgress.Style = ProgressBarStyle.Blocks
        pbProgress.Value = pbProgress.Maximum
        If m_EndStyle = WinProgressEndStyles.CloseOnEnd Then
            Close()
        Else
            cmdButton.Text = "OK"
            cmdButton.Enabled = True
            cmdButton.Visible = True
        End If
    End Sub

    ' Cancel asks the sub to stop (it reads BackgroundWorker.CancellationPending); OK closes.
    Private Sub cmdButton_Click(sender As Object, e As EventArgs) Handles cmdButton.Click
        If m_Worker.IsBusy Then
            m_Worker.CancelAsync()
            cmdButton.Enabled = False
        Else
            Close()
        End If
    End Sub

    ' The dialog stays open while the sub runs.
    Private Sub CWinProgressDialog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If m_Worker.IsBusy Then e.Cancel = True
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then m_Worker.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
