Imports System.Text.RegularExpressions
Imports Solneria.AppLib
Imports Solneria.AzCloudLib
Imports Solneria.WinProgressLib

''' <summary>
''' 001 AppLib jobs L7-L10: the run log, its Close and delivery, operator messages and the run with
''' progress. No log here is closed with a preset that mails.
''' </summary>
Public Class CAppLogTests
    ''' <summary>
    ''' {0} takes the delivery folder. Delivery is None with Y for only on failure, so a failed run
    ''' copies its logs to the folder and uploads nothing.
    ''' </summary>
    Private Const OptionsXml As String = "<LoggingOptions><DeliveryMethod>None</DeliveryMethod><DeliveryOnlyOnFailure>Y</DeliveryOnlyOnFailure><DeliveryFolderpath>{0}</DeliveryFolderpath></LoggingOptions>"

    <Fact>
    Public Sub L7_CAppLog_SendMessageVarsChildLogsValuesLogs()
        Dim lv_Dir As String = NewTempDir()
        Try
            ' Unmanned mode with the WinAppAtClient preset and no options XML.
            Dim lv_Log As CAppLog = NewLog(lv_Dir, AppUiModes.Unmanned)
            Dim lv_Sent As New List(Of String)
            AddHandler lv_Log.OnMessageSent, Sub(m) lv_Sent.Add(m)
            ' With no arguments the message is not formatted, so "{x}" reaches the handler and the
            ' file unchanged.
            lv_Log.SendMessage("plain {x}")
            lv_Log.SendMessage("{0} of {1}", "1", "2")
            Assert.Equal({"plain {x}", "1 of 2"}, lv_Sent)
            Dim lv_Lines() As String = File.ReadAllLines(lv_Log.AppLogFile.Filepath)
            ' The second line of the file holds the creation message, which uses the dotted name
            ' "Solneria.Tests".
            Assert.Contains("AppLog created successfully for Solneria.Tests D Test.", lv_Lines(1))
            ' Each line is a date, a time with milliseconds after a colon, then ": " and the
            ' message.
            Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d:\d{3}: 1 of 2$", lv_Lines.Last)
            Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d:\d{3}: hi$", CAppLog.TimestampMessage("hi"))
            Dim lv_Child As ChildLog = lv_Log.AddChildLog("db")
            ' A child log's path is the main log's path plus "." and the child's name and ".log".
            Assert.Equal(lv_Log.AppLogFile.Filepath & ".db.log", lv_Child.Filepath)
            lv_Log.AddAppLogVar("Run", "2")
            lv_Log.AddValuesLogDelegate(Function() "delegate values" & Environment.NewLine)
            Dim lv_Values As String = lv_Log.GetAllValuesLogs()
            Assert.Contains("Values for: Solneria.AppLib.AppInfo", lv_Values)
            Assert.Contains("Values for: Solneria.AppLib.LoggingOptions", lv_Values)
            ' The delegate's text comes after the options block and before the AppLogStats block.
            Assert.True(lv_Values.IndexOf("delegate values") < lv_Values.IndexOf("Values for: Solneria.AppLib.AppLogStats"))
            ' GetAllValuesLogs leaves ElapsedTime set, though SetEndTime was never called.
            Assert.NotNull(lv_Log.Stats.ElapsedTime)
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L8_Close_FailedRun_RenamesWritesValuesAndCopiesToDeliveryFolder()
        Dim lv_Dir As String = NewTempDir()
        Try
            Dim lv_Deliver As String = Path.Combine(lv_Dir, "deliver")
            ' The options XML replaces the preset's options, so delivery goes to lv_Deliver.
            Dim lv_Log As CAppLog = NewLog(lv_Dir, AppUiModes.Unmanned, String.Format(OptionsXml, lv_Deliver))
            Dim lv_Closed As New List(Of String)
            AddHandler lv_Log.OnClose, Sub(m) lv_Closed.Add(m)
            Dim lv_TempFolder As String = lv_Log.AppLogFile.UsersAppTempFolderpath
            ' Only "db" gets a file. "never" has none and leaves no copy in the delivery folder.
            File.WriteAllText(lv_Log.AddChildLog("db").Filepath, "child text")
            lv_Log.AddChildLog("never")
            lv_Log.AddAppLogVar("Run", "2")
            lv_Log.Stats.AddClientId("07")
            ' One handled exception is enough to make the run a Failure.
            lv_Log.Stats.HandledExceptionCount = 1
            lv_Log.Close()
            ' The closed name joins, with "-", the app name, start time, cleaned user, var name
            ' and value, client ids and result, e.g. "...-tuser1-Run-2-07-Failure".
            Dim lv_Base As String = $"SolneriaTests D Test-{lv_Log.Stats.StartTime:yyyyMMdd_HHmmss}-tuser1-Run-2-07-Failure"
            ' In ordinal order "-db.log" sorts before ".log", because '-' (0x2D) comes before '.'
            ' (0x2E).
            Assert.Equal({lv_Base & "-db.log", lv_Base & ".log"}, Directory.GetFiles(lv_Deliver).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
            ' The renamed log also stays in the user's temp folder.
            Assert.True(File.Exists(Path.Combine(lv_TempFolder, lv_Base & ".log")))
            Assert.Equal("child text", File.ReadAllText(Path.Combine(lv_Deliver, lv_Base & "-db.log")))
            Dim lv_Text As String = File.ReadAllText(Path.Combine(lv_Deliver, lv_Base & ".log"))
            Assert.Contains("Values for: Solneria.AppLib.EnvironmentInfo", lv_Text)
            Assert.Contains("1 handled exceptions were logged while the app was running.", lv_Text)
            ' After Close, AppLogFile.Filepath points at the copy in the delivery folder.
            Assert.Equal(Path.Combine(lv_Deliver, lv_Base & ".log"), lv_Log.AppLogFile.Filepath)
            ' OnClose fires exactly once, with the closing text.
            Assert.Equal("AppLog closed successfully.", lv_Closed.Single)
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L8_Close_SuccessWithDeliveryOnlyOnFailure_DeletesLogs()
        Dim lv_Dir As String = NewTempDir()
        Try
            Dim lv_Deliver As String = Path.Combine(lv_Dir, "deliver")
            Dim lv_Log As CAppLog = NewLog(lv_Dir, AppUiModes.Unmanned, String.Format(OptionsXml, lv_Deliver))
            File.WriteAllText(lv_Log.AddChildLog("db").Filepath, "child text")
            ' A successful run with delivery only on failure deletes both the main and the child
            ' log, and delivers nothing.
            lv_Log.Close()
            Assert.Equal(AppLogResultTypes.Success, lv_Log.Stats.ResultType)
            Assert.Empty(Directory.GetFiles(lv_Log.AppLogFile.UsersAppTempFolderpath))
            Assert.Empty(Directory.GetFiles(lv_Deliver))
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L8_Close_FailedRunAtClient_UploadsLogToCloud()
        Dim lv_Dir As String = NewTempDir()
        ' The container name is fixed, not per test, so the blob is removed in Finally and
        ' CreateIfNotExists tolerates an existing container.
        Dim lv_Container As AzCloudContainer = New AzCloudClient("UseDevelopmentStorage=true").GetContainer("expay-db")
        lv_Container.CreateIfNotExists()
        Dim lv_Blob As String = ""
        Try
            Dim lv_Log As CAppLog = NewLog(lv_Dir, AppUiModes.Unmanned)
            ' A random var value makes the closed file name, and so the blob name, unique to this
            ' run.
            lv_Log.AddAppLogVar("", Guid.NewGuid.ToString("N"))
            ' An unhandled exception makes the run fail, and the preset's AzCloud delivery uploads
            ' the log under "logs/".
            lv_Log.Stats.UnhandledException = Thrown("run failed")
            lv_Log.Close()
            lv_Blob = "logs/" & Path.GetFileName(lv_Log.AppLogFile.Filepath)
            Assert.EndsWith("-Failure.log", lv_Blob)
            Assert.True(CBool(lv_Container.FileExists(lv_Blob)))
            Dim lv_Down As String = Path.Combine(lv_Dir, "down.log")
            lv_Container.DownloadFile(lv_Blob, lv_Down)
            Assert.Contains("run failed", File.ReadAllText(lv_Down))
        Finally
            ' Cleans up only when the test got as far as naming the blob.
            If lv_Blob <> "" AndAlso CBool(lv_Container.FileExists(lv_Blob)) Then lv_Container.DeleteFile(lv_Blob)
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L9_OperatorMessageBoxes()
        Dim lv_Dir As String = NewTempDir()
        Dim lv_Seen As New List(Of String)
        Try
            ' Manned mode shows message boxes. Each one blocks until the timer records its texts
            ' and closes it.
            Dim lv_Log As CAppLog = NewLog(lv_Dir, AppUiModes.Manned, String.Format(OptionsXml, Path.Combine(lv_Dir, "deliver")))
            Using lv_Timer As System.Windows.Forms.Timer = OnModal(lv_Seen)
                lv_Log.SendMessageWithUserPrompt("Please check the input {x}.")
                lv_Log.SendMessageWithUserPromptAndException("Step failed.", Thrown("inner cause"))
                ' A missing folder shows an "Unable to explore" box instead of throwing.
                lv_Log.LoggingOptions.DeliveryFolderpath = Path.Combine(lv_Dir, "missing")
                lv_Log.ExploreToDeliveryFolderpath()
                lv_Log.LoggingOptions.DeliveryFolderpath = Path.Combine(lv_Dir, "deliver")
                Assert.Equal(Path.Combine(lv_Dir, "deliver"), ExplorerOpened(lv_Dir, AddressOf lv_Log.ExploreToDeliveryFolderpath))
                ' True shows a box titled with the app name; False shows nothing, as the "Quiet
                ' App" assertion checks.
                CAppLog.HandleStartupException("Startup App", Thrown("no config"), True)
                CAppLog.HandleStartupException("Quiet App", Thrown("quiet"), False)
                ' A failed Manned run shows a problem box at Close, titled with the app name and
                ' assembly version.
                lv_Log.Stats.SetResult(AppLogResultTypes.Failure)
                lv_Log.Close()
            End Using
            Assert.Contains("Please check the input {x}.", lv_Seen)
            Assert.Contains("Step failed.", lv_Seen)
            Assert.Contains("Solneria.Tests D Test " & GetType(CAppLogTests).Assembly.GetName.Version.ToString, lv_Seen)
            Assert.Contains(lv_Seen, Function(s) s.StartsWith("Unable to explore to folderpath"))
            Assert.Contains("Startup App", lv_Seen)
            Assert.Contains(lv_Seen, Function(s) s.StartsWith("An unexpected error occured during application startup"))
            Assert.DoesNotContain("Quiet App", lv_Seen)
            Assert.Contains(lv_Seen, Function(s) s.StartsWith("Fabrikam detected one or more problems"))
            ' The only file delivered is the closed log, which holds the prompt and the inner
            ' exception's message.
            Dim lv_Text As String = File.ReadAllText(Directory.GetFiles(Path.Combine(lv_Dir, "deliver")).Single)
            Assert.Contains("Please check the input {x}.", lv_Text)
            Assert.Contains(": inner cause", lv_Text)
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L9_HandleWinformException_LogsShowsAndClosesForm()
        Dim lv_Dir As String = NewTempDir()
        Dim lv_Seen As New List(Of String)
        Try
            Dim lv_Log As CAppLog = NewLog(lv_Dir, AppUiModes.Manned)
            Using lv_Form As New Form With {.Name = "frmMain"}, lv_Timer As System.Windows.Forms.Timer = OnModal(lv_Seen)
                Dim lv_Closed As Boolean = False
                AddHandler lv_Form.FormClosed, Sub() lv_Closed = True
                lv_Form.Show()
                ' With True, the form is closed after the error box. The box text names the form
                ' and holds the exception message; the handled count becomes 1.
                lv_Log.HandleWinformException(lv_Form, Thrown("grid broke"), True)
                Assert.True(lv_Closed)
            End Using
            Assert.Contains(lv_Seen, Function(s) s.StartsWith("An error occurred on winform frmMain...") AndAlso s.Contains("grid broke"))
            Assert.Equal(1, lv_Log.Stats.HandledExceptionCount)
            Assert.Contains("grid broke", File.ReadAllText(lv_Log.AppLogFile.Filepath))
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L10_RunAppAsyncWithProgress_ShowsEachMessage()
        Dim lv_Dir As String = NewTempDir()
        Dim lv_Seen As New List(Of String)
        Try
            Dim lv_Log As CAppLog = NewLog(lv_Dir, AppUiModes.Manned)
            ' Polls for up to 100 × 50 ms = 5 s, under the same lock the timer takes while it adds
            ' texts.
            Dim lv_Shown = Function(m As String)
                               For i As Integer = 1 To 100
                                   SyncLock lv_Seen
                                       If lv_Seen.Contains(m) Then Return True
                                   End SyncLock
                                   Threading.Thread.Sleep(50)
                               Next
                               Return False
                           End Function
            Dim lv_Results As New List(Of Boolean)
            ' The action does nothing, so the progress dialog stays open while its texts are still
            ' recorded on every tick.
            Using lv_Timer As System.Windows.Forms.Timer = OnModal(lv_Seen, Sub(f) Return)
                ' The sub must run off this thread: its polling sleeps while the timer, which
                ' ticks on this thread, records the dialog's texts.
                CAppLog.RunAppAsyncWithProgress(lv_Log,
                    Sub()
                        lv_Log.SendMessage("Step one of the run")
                        lv_Results.Add(lv_Shown("Step one of the run"))
                        lv_Log.SendMessage("Step {0} of the run", "two")
                        lv_Results.Add(lv_Shown("Step two of the run"))
                    End Sub, "Running D Test", False, WinProgressStyles.Steps, WinProgressEndStyles.CloseOnEnd, 2)
                ' A failing sub's error names that sub, not the dialog.
                Dim lv_Error As Exception = Thrown(Sub() CAppLog.RunAppAsyncWithProgress(lv_Log, AddressOf FailingSubMain, "Failing D Test", False, WinProgressStyles.Marquee, WinProgressEndStyles.CloseOnEnd, 0))
                ' The error that reaches the caller names the failing method and carries its
                ' message.
                Assert.Contains("CAppLogTests.FailingSubMain()", lv_Error.Message)
                Assert.Contains("the sub failed", lv_Error.Message)
            End Using
            ' Both step messages appeared in the dialog within the wait.
            Assert.Equal({True, True}, lv_Results)
            Assert.Contains("Running D Test", lv_Seen)
            lv_Log.SendMessage("after the run")
            ' The log stays usable after the run and still timestamps its lines.
            Assert.EndsWith(": after the run", File.ReadAllLines(lv_Log.AppLogFile.Filepath).Last)
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so AddressOf needs no instance. Its name is what the error message must contain.
    ''' </summary>
    Private Shared Sub FailingSubMain()
        Throw New InvalidOperationException("the sub failed")
    End Sub
End Class
