Imports System.IO
Imports System.Windows.Forms
Imports Solneria.AzCloudLib
Imports Solneria.ExpayLib
Imports Solneria.ExtensionLib
Imports Solneria.ExtensionLib.PubLib
Imports Solneria.WinProgressLib

''' <summary>
''' Writes one main run log plus optional child logs. On Close it renames them by run result, then
''' copies, emails, uploads or deletes them according to LoggingOptions.
''' </summary>
Public Class CAppLog
    Implements IDisposable

    '// App log level and display options.
    Public AppUiMode As AppUiModes
    Public AppInfo As AppInfo
    Public EnvironmentInfo As EnvironmentInfo
    Public Stats As AppLogStats
    Public AppLogFile As AppLogFile
    Public LoggingOptions As LoggingOptions

    '// The result message returned to the calling application.
    Dim AppResultMessage As String

    '// Events.
    Public Event OnMessageSent(ByVal pv_Message As String)
    Public Event OnClose(ByVal pv_Message As String)

    '// Used to notify other parts of the application if needed during the execution of the app logic. They are raised immediately before the AppLog is closed.
    '// Normally, AppLogs are closed when the application ends its run, but in the case of forms, the AppLog is normally closed as part of the form closing routine.
    '// The GetValuesLogDelegate is a function delegate that requires an empty parameter list and returns a string.
    Public GetValuesLogDelegates As New List(Of GetValuesLogDelegate)

    '// Internal tracking vars.
    Private AppVars As New List(Of AppVar)
    ''' <summary>
    ''' Child logs are renamed, copied, emailed and deleted together with the main log.
    ''' </summary>
    Private ChildLogs As New List(Of ChildLog)

    Public Sub New(
                  ByVal pv_AppUiMode As AppUiModes,
                  ByVal pv_AppInfo As Solneria.AppLib.AppInfo,
                  ByVal pv_EnvironmentInfo As EnvironmentInfo,
                  ByVal pv_LoggingOptionsType As LoggingOptionsTypes
                    )

        Dim strEx As String = ""

        Try

            '// Set the run escape mode.
            AppUiMode = pv_AppUiMode

            '// Initialize in memory params.
            Me.AppInfo = pv_AppInfo
            Me.EnvironmentInfo = pv_EnvironmentInfo
            ' Stats must exist before AppLogFile, which receives it, and AppLogFile and
            ' LoggingOptions must be set before the first SendMessage, which reads both.
            Stats = New AppLogStats
            LoggingOptions = New LoggingOptions(pv_LoggingOptionsType)
            AppLogFile = New AppLogFile(pv_AppInfo, pv_EnvironmentInfo, Stats)

            '// Display log creation output info.
            Call SendMessage("**************************************************")
            Call SendMessage("AppLog created successfully for {0}.", pv_AppInfo.AppName)
            Call SendMessage("AppLogFile.Filepath: {0}.", Me.AppLogFile.Filepath)

        Catch ex As Exception

            '// Get exception details.
            strEx = ex.xGetExceptionInfo("")

            '// Display exception.
            Call SendMessage(strEx)

            If (AppUiMode = AppUiModes.Manned) Then
            End If
        End Try
    End Sub

    '//============================================================================================================================================
    '//                      COMMON PROCEDURES SECTION: COMMON GLOBAL APPLICATION METHODS AND SUPPORTING PROCEDURES THAT ARE AVAILABLE TO ALL.
    '//============================================================================================================================================ 
    Public Sub SendMessage(ByVal pv_strMessage As String)

        '// Declare local constants.
        Dim strLogFilepath As String
        Dim strLogText As String

        Try

            '// Assign global reference.
            strLogFilepath = Me.AppLogFile.Filepath

            '// Start message.
            Dim dtTimestampNow As Date = Now
            ' The timestamp uses a colon before the milliseconds, for example "HH:mm:ss:fff".
            ' TimestampMessage uses the same format.
            strLogText = dtTimestampNow.ToString("MM/dd/yyyy HH:mm:ss:fff") & ": "

            '// Add app message.
            strLogText &= pv_strMessage

            '// Log message.
            File.AppendAllText(strLogFilepath, strLogText & Environment.NewLine)

            '// Display messages in console.
            If LoggingOptions.LogToConsole Then Console.WriteLine(strLogText)

            '// If a background worker has been assigned, then forward the message to it as a progress report.
            If AppInfo.AppBackgroundWorker IsNot Nothing Then Call AppInfo.AppBackgroundWorker.ReportProgress(0, pv_strMessage)

            '// Send event notification.
            RaiseEvent OnMessageSent(pv_strMessage)

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try
    End Sub

    Public Sub SendMessage(
                          ByVal pv_Format As String,
                          ByVal ParamArray pv_Args() As String
                          )

        Try

            '// If no args, then just send the format string.
            If pv_Args.Length = 0 Then
                Call SendMessage(pv_Format)
                Exit Sub
            End If

            '// Send the formatted string.
            Call SendMessage(String.Format(pv_Format, pv_Args))

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try
    End Sub

    Public Sub SendMessageWithUserPrompt(
                                        ByVal pv_strMessage As String,
                                        Optional ByVal pv_MessageLevel As AppLogMessageLevels = AppLogMessageLevels.Level_0
                                        )
        Try

            '// Log the message as it is.
            Call SendMessage(pv_strMessage)

            '// Show the message to the operator in a messagebox.
            System.Windows.Forms.MessageBox.Show(pv_strMessage, Me.AppInfo.AppCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try
    End Sub

    Public Sub SendMessageWithUserPromptAndException(
                                                    ByVal pv_strMessage As String,
                                                    ByVal pv_Exception As Exception
                                                    )
        Try

            '// Send message.
            Call SendMessageWithUserPrompt(pv_strMessage)

            '// Send exception message details.
            SendMessage(pv_Exception.Message.ToString)

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try
    End Sub

    '//============================================================================================================================================
    '//                                      CONTROL HANDLERS SECTION: WINFORMS.
    '//============================================================================================================================================
    Sub HandleWinformException(ByVal pv_Winform As Form, ByVal pv_Exception As Exception, ByVal pv_Close As Boolean)

        Dim strErr As String

        Try
            '// Track count of exceptions.
            Stats.HandledExceptionCount += 1

            '// Get the exception detail.
            strErr = ""
            strErr &= String.Format("An error occurred on winform {0}...", pv_Winform.Name)
            strErr &= Environment.NewLine & Environment.NewLine
            strErr &= pv_Exception.xGetExceptionDetail

            '// Send message to next form to log.
            Call SendMessage(strErr & Environment.NewLine)

            '// Display message to user.
            AppInfo.ShowAppMessageBox(strErr, MessageBoxButtons.OK, MessageBoxIcon.Information)

            '// Close the form.
            If pv_Close Then pv_Winform.Close()

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try

    End Sub

    Public Sub ExploreToDeliveryFolderpath()

        Try

            '// Explore to file.
            Call PubLib.ExploreToFolderpath(LoggingOptions.DeliveryFolderpath)

        Catch ex As Exception

            '// Declare local constants.
            Dim strMsg As String

            '// Compose message.
            strMsg = "Unable to explore to folderpath..." & Environment.NewLine & Environment.NewLine
            strMsg &= ex.xGetExceptionInfo("")

            '// Display message to user.
            AppInfo.ShowAppMessageBox(strMsg, MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        End Try

    End Sub

    '//============================================================================================================================================
    '//                                      BUILD LOG MESSAGES AND METADATA CODE SECTION:
    '//============================================================================================================================================
    Public Sub AddValuesLogDelegate(ByVal pv_GetValuesLogDelegate As GetValuesLogDelegate)
        Try

            '// Add to collection.
            Call GetValuesLogDelegates.Add(pv_GetValuesLogDelegate)

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try
    End Sub

    ''' <summary>
    ''' Vars appear in the log filename and the email subject in the order they are added.
    ''' </summary>
    Public Sub AddAppLogVar(pv_Name As String, pv_Value As String)

        Try

            '// Add new var.
            AppVars.Add(New AppVar(pv_Name, pv_Value))

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try
    End Sub

    Public Function AddChildLog(pv_UniqueSuffix As String) As ChildLog

        '// Declare return value.
        Dim retChildLog As ChildLog = Nothing

        Try

            '// Set the child log filepath
            Dim strChildLogFilepath As String = AppLogFile.Filepath & "." & pv_UniqueSuffix & ".log"

            '// Add a new child log object.
            retChildLog = New ChildLog
            retChildLog.UniqueSuffix = pv_UniqueSuffix
            retChildLog.Filepath = strChildLogFilepath

            '// Add the child log object to the collection.
            ChildLogs.Add(retChildLog)

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try

        '// Return function results.
        Return retChildLog

    End Function

    Public Function GetAllValuesLogs() As String

        '// Declare return value.
        Dim retLogs As String = ""

        Try

            '// Set end time if CloseStats() has not been called.
            Stats.SetEndTime()

            '// Add label.
            retLogs = "AppLog Value Logs..." & Environment.NewLine

            '// Add values from local class modules.
            retLogs &= AppInfo.GetValuesLog(False)
            retLogs &= EnvironmentInfo.GetValuesLog(False)
            retLogs &= AppLogFile.GetValuesLog(False)
            retLogs &= LoggingOptions.GetValuesLog(False)

            '// Add values from delegates.
            Dim MyDelegate As GetValuesLogDelegate
            ' Delegates are invoked in the order they were added. An exception from one aborts the
            ' whole values log.
            For Each MyDelegate In GetValuesLogDelegates
                retLogs &= MyDelegate.Invoke()
            Next

            '// Add values at the end of the log.
            retLogs &= Stats.GetValuesLog(False)

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try

        '// Return function results.
        Return retLogs

    End Function

    '//============================================================================================================================================
    '//                      CLOSE LOG AND HANDLE DELIVERY TO USER METHID AND SUPPORTING SUBS AND FUNCTIONS
    '//============================================================================================================================================
    Public Sub Close()

        '// Declare local constants.
        Dim AppLogsFilename As String
        Dim strMsgUser As String
        Dim blnCloseFailed As Boolean = False

        Try

            SendMessage("Closing AppLog...")

            '// Check for client Ids.
            If Not String.IsNullOrWhiteSpace(Stats.ClientIds) Then
                '// Add client id to text for filename.
                AddAppLogVar("", Stats.ClientIds)
            End If

            SendMessage("Finalizing app log stats...")
            '// End stats recording and analyze the log file.
            Stats.FinalizeStats()

            ' The filename includes ResultType and StartTime, so this must come after
            ' FinalizeStats; renaming earlier would name the file by an unfinished result.
            SendMessage("Renaming app log files...")
            '// Set filename for main app log.
            AppLogsFilename = GetAppLogFilename()

            '// Renaming the parent and all child logs must be based on the logging options. It can only be performed once.
            Call RenameAppLogs(AppLogsFilename)

            SendMessage("Logging system info and app result...")
            '// Write environment info to log.
            AppLogFile.WriteLine("")
            ' The values log includes AppLogFile's values, which by now hold the renamed path.
            AppLogFile.WriteLine(GetAllValuesLogs)
            AppLogFile.WriteLine("")
            AppLogFile.WriteLine("")
            AppLogFile.WriteLine(Stats.Result)

            '// Only log this if an exception occurred.
            If Stats.UnhandledException IsNot Nothing Then
                AppLogFile.WriteLine("")
                AppLogFile.WriteLine("")
                AppLogFile.WriteLine(Stats.UnhandledExceptionDetail)
                AppLogFile.WriteLine("")
                AppLogFile.WriteLine("")
            End If

            ' Any exception here ends the whole delivery block silently. A failed cloud upload
            ' skips the folder copy, the email and the delete that follow.
            Try

                '// If the run did not succeed and cloud delivery has been assigned, then upload the app log.
                If Stats.ResultType <> AppLogResultTypes.Success AndAlso LoggingOptions.DeliveryMethod = AppLogDeliveryMethods.AzCloud Then
                    '// Deliver app logs to cloud.
                    Call DeliverAppLogsToCloud()
                End If

                '// Scenario: If DeliveryOnlyOnFailure and the run result is success, then app logs are not delivered.
                '// Scenario: If DeliveryFolderpath not specified, then app logs are not copied.
                If Stats.ResultType <> AppLogResultTypes.Success _
                    Or Not LoggingOptions.DeliveryOnlyOnFailure _
                    Then
                    ' The copy runs before the email and moves AppLogFile.Filepath and the child
                    ' paths to the delivery folder, so the email body then lists the copied paths.
                    If Not String.IsNullOrWhiteSpace(LoggingOptions.DeliveryFolderpath) Then CopyAppLogsToLogsFolder()
                    If LoggingOptions.DeliveryMethod = AppLogDeliveryMethods.SMTP Then
                        SendMessage("Sending email via SMTP...")
                        '// Deliver app logs via smtp.
                        Call DeliverAppLogsToEmailSmtp()
                    End If
                Else
                    '// Delete the app logs.
                    Call DeleteAppLogs()
                End If

            Catch ex As Exception
            End Try

            '// If an unhandled exception occurred during the run and the run is associated with
            '// a human operator, then display messagebox.
            If AppUiMode = AppUiModes.Manned And Stats.ResultType = AppLogResultTypes.Failure Then
                '// PreCondition. Compose message.
                strMsgUser = "Fabrikam detected one or more problems while the application was running. Details have been collected and may be sent for evaluation. Application logs have also been stored locally for remote support assistance."
                strMsgUser &= Environment.NewLine & Environment.NewLine
                strMsgUser &= "Please call Fabrikam at 555-0100 for support if the issue persists."
                If Stats.UnhandledException IsNot Nothing Then
                    strMsgUser &= Environment.NewLine & Environment.NewLine & Stats.UnhandledExceptionDetail
                End If
                '// Present PreCondition UI message.
                AppInfo.ShowAppMessageBox(strMsgUser, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception

            RaiseEvent OnClose("AppLog did not close successfully." & Environment.NewLine & Environment.NewLine & ex.xGetExceptionDetail)
            blnCloseFailed = True

        Finally
            '// Set notification.
            If Not blnCloseFailed Then RaiseEvent OnClose("AppLog closed successfully.")

            '// Release resources execute the virtual Dispose() procedure.
            Call Me.Dispose()
        End Try
    End Sub

    Private Function GetAppLogFilename() As String

        '// Declare return value.
        Dim retFilename As String = ""

        Try

            ' Example with no app vars: "App-<yyyyMMdd_HHmmss>-User-Success.log". With vars giving
            ' "07", {3} is "-07" and the name becomes "App-<yyyyMMdd_HHmmss>-User-07-Success.log".
            retFilename = String.Format("{0}-{1}-{2}{3}-{4}.log",
                                         AppInfo.AppNameCleaned,
                                         Stats.StartTime.ToString("yyyyMMdd_HHmmss"),
                                         EnvironmentInfo.WinUserNameCleaned,
                                         GetAppVarsAsTextForFilename,
                                         Stats.ResultType.ToString()
                                        )

        Catch ex As Exception
            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try

        '// Return results.
        Return retFilename

    End Function

    Private Sub RenameAppLogs(ByVal pv_MainLogFilename As String)

        '// Declare local constants.
        Dim strAppLogFilepath As String
        Dim strFolderpath As String
        Dim strFilename As String
        Dim strUpdatedFilepath As String

        Try

            '// Assign app log filepath.
            strAppLogFilepath = AppLogFile.Filepath
            strFolderpath = Path.GetDirectoryName(strAppLogFilepath)
            strFilename = pv_MainLogFilename
            strUpdatedFilepath = Path.Combine(strFolderpath, strFilename)

            '// Rename the logs file.
            PubLib.RenameFilepath(strAppLogFilepath, strUpdatedFilepath)

            '// Update the filepath for the app log.
            AppLogFile.Filename = strFilename
            AppLogFile.Filepath = strUpdatedFilepath

            '// Process each element in the array.
            Dim itmChildLog As ChildLog
            ' Only child files that already exist are renamed. A child whose file was never
            ' written keeps its original path.
            For Each itmChildLog In ChildLogs

                '// Only if the file exists...
                If File.Exists(itmChildLog.Filepath) Then

                    '// Assign filepath parts.
                    strFolderpath = Path.GetDirectoryName(itmChildLog.Filepath)
                    ' The child name is built from the same main filename without ".log". Suffix
                    ' "db" gives "<main name>-db.log" in the child's own folder.
                    strFilename = Path.GetFileNameWithoutExtension(GetAppLogFilename()) & "-" & itmChildLog.UniqueSuffix & ".log"
                    strUpdatedFilepath = Path.Combine(strFolderpath, strFilename)

                    '// Rename the logs file.
                    PubLib.RenameFilepath(itmChildLog.Filepath, strUpdatedFilepath)

                    '// Update the filepath for the child log.
                    itmChildLog.Filepath = strUpdatedFilepath

                End If
            Next

        Catch ex As Exception
            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try
    End Sub

    Private Function GetEmailSubject() As String

        '// Declare return value.
        Dim retSubject As String

        Try

            '// Get app vars as text.
            Dim strAppVarsText As String = GetAppVarsAsText("- ", " ")

            '// Format email subject.
            retSubject = String.Format("{0} - {1} - ({2}) {3}",
                                            AppInfo.AppName,
                                            Stats.ResultType,
                                            EnvironmentInfo.WinUserName,
                                            strAppVarsText
                                            ).Trim

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try

        '// Return result.
        Return retSubject

    End Function

    Private Sub DeliverAppLogsToEmailSmtp()

        '// Declare local constants.
        Dim strBody As String
        Dim strSubject As String

        Try

            '// Assign subject and body.
            strSubject = GetEmailSubject()
            strBody = AppInfo.GetValuesLog(True)
            strBody &= Stats.GetValuesLog(True)
            strBody &= "Application logs..." & Environment.NewLine
            strBody &= AppLogFile.Filepath & Environment.NewLine

            '// Process each element in the array.
            Dim itmChildLog As ChildLog
            ' Only child logs whose files exist are listed in the body.
            For Each itmChildLog In ChildLogs

                '// Only if the file exists...
                If File.Exists(itmChildLog.Filepath) Then strBody &= itmChildLog.Filepath & Environment.NewLine

            Next

            '// Add the run result text to the body.
            strBody &= Environment.NewLine
            strBody &= Stats.Result
            ' Exception detail is appended only when it has visible text.
            If Not String.IsNullOrWhiteSpace(Stats.UnhandledExceptionDetail) Then
                strBody &= Environment.NewLine
                strBody &= Environment.NewLine
                strBody &= Stats.UnhandledExceptionDetail
            End If

            '// Deliver app logs via smtp.
            ServerOptions.SendSmtpMail(strSubject,
                                       strBody,
                                       LoggingOptions.DeliverySMTPSendEmailFrom,
                                       LoggingOptions.DeliverySMTPSendEmailTo,
                                       False,
                                       Nothing)

        Catch ex As Exception
            '// This Try-Catch block should protect the application code from any failures in this process. 
        End Try

    End Sub

    Private Sub DeliverAppLogsToCloud()

        '// Declare local constants.
        Dim itmRemoteStorageProvider As IRemoteFilesWorker

        Try

            '// Get the remote storage provider.
            itmRemoteStorageProvider = ServerOptions.GetRemoteFilesWorker(RemoteLocations.AzCloud)

            '// Get the app logs filepath and the remotelog folderpath.
            Dim strLogsFilepath As String = AppLogFile.Filepath
            Dim strLogsRemoteFolderpath As String = ServerOptions.AzCloudFolder_Logs

            '// Get the remote log filepath.
            Dim strLogsFilename As String = Path.GetFileName(strLogsFilepath)
            ' Path.Combine uses the Windows separator, so the remote path is "logs\<log
            ' filename>".
            Dim strLogsRemoteFilepath As String = Path.Combine(strLogsRemoteFolderpath, strLogsFilename)

            '// Upload the app log file.
            itmRemoteStorageProvider.Upload(strLogsFilepath, strLogsRemoteFilepath)

        Catch ex As Exception
            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        Finally
            itmRemoteStorageProvider = Nothing
        End Try
    End Sub

    Private Sub CopyAppLogsToLogsFolder()

        '// Declare local constants.
        Dim strDeliveryFolderpath As String
        Dim strFilename As String
        Dim strAppLogFilepath As String
        Dim strUpdatedFilepath As String

        Try
            Try

                '// Copy the log to a log folder if the DeliveryFolderpath property has been set.

                '// Assign filepath parts.
                strDeliveryFolderpath = LoggingOptions.DeliveryFolderpath

                '// Verify the foldername was provided.
                If String.IsNullOrWhiteSpace(LoggingOptions.DeliveryFolderpath) Then
                    ' This repeats the caller's check, so a direct call with no delivery folder
                    ' copies nothing.
                    Exit Sub
                End If

                '// Create the Logs folder if it does not exist already.
                Call LoggingOptions.CreateDeliveryFolderpath()

                SendMessage("Copying files to logs folder...")

                '// Assign app log filepath.
                strAppLogFilepath = AppLogFile.Filepath
                strFilename = Path.GetFileName(strAppLogFilepath)
                strUpdatedFilepath = Path.Combine(strDeliveryFolderpath, strFilename)

                '// Copy the log file.
                File.Copy(strAppLogFilepath, strUpdatedFilepath, True)

                '// Update the filepath for the app log.
                AppLogFile.Filepath = strUpdatedFilepath

                '// Process each element in the array.
                Dim itmChildLog As ChildLog
                For Each itmChildLog In ChildLogs

                    '// Only if the file exists...
                    If File.Exists(itmChildLog.Filepath) Then

                        '// Assign filepath parts.
                        strAppLogFilepath = itmChildLog.Filepath
                        strFilename = Path.GetFileName(strAppLogFilepath)
                        strUpdatedFilepath = Path.Combine(strDeliveryFolderpath, strFilename)

                        '// Copy the log file.
                        File.Copy(strAppLogFilepath, strUpdatedFilepath, True)

                        '// Update the filepath for the child log.
                        itmChildLog.Filepath = strUpdatedFilepath

                    End If
                Next

            Catch ex As Exception
                '// Throw exception.
                Throw New Exception(ex.xGetExceptionInfo(""))
            End Try

        Catch ex As Exception
            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try
    End Sub

    Private Sub DeleteAppLogs()

        Try

            '// Delete file if it exists already.
            If File.Exists(AppLogFile.Filepath) Then PubLib.DeleteFilepath(AppLogFile.Filepath, True)

            '// Process each element in the array.
            Dim itmChildLog As ChildLog
            For Each itmChildLog In ChildLogs
                If File.Exists(itmChildLog.Filepath) Then PubLib.DeleteFilepath(itmChildLog.Filepath, True)
            Next

        Catch ex As Exception
            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try
    End Sub

    Private Function GetAppVarsAsText(pv_VarValueDelim As String, pv_ListDelim As String) As String

        '// Declare return value.
        Dim retValue As String = ""

        Try

            '// Process each client object in the list collection.
            Dim itmAppVar As AppVar
            For Each itmAppVar In AppVars

                '// Get the combined name and value pair based on the delimiter.
                Dim strVar = itmAppVar(pv_VarValueDelim)

                '// If the var starts with the list delim char then don't add to front of list.
                '// This is because we want to preserve the numeric format of vars like 01 = first client.
                '// This is also because we want to add filler to the list for form that are not processed
                '// because they were not run.
                If Not strVar.StartsWith(pv_ListDelim) Then
                    '// If the return value has already been assigned data, then prepend a list delimiter char.
                    If Not String.IsNullOrWhiteSpace(retValue) Then retValue &= pv_ListDelim
                End If
                retValue &= strVar
            Next

        Catch ex As Exception
            '// Append delim props to exception data.
            ex.Data.Add("pv_VarValueDelim", pv_VarValueDelim)
            ex.Data.Add("pv_ListDelim", pv_ListDelim)

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try

        '// Return results.
        Return retValue
    End Function

    Private Function GetAppVarsAsTextForFilename()

        '// Declare return value.
        Dim retValue As String = ""

        Try

            '// Get vars as text.
            If AppVars.Count > 0 Then
                retValue &= GetAppVarsAsText("-", "-")
            End If

            '// Clean the string for a filepath.
            retValue = PubLib.CleanStringForFilepath(retValue)

            '// Add filename prefix char if needed and string is not empty.
            If Not String.IsNullOrWhiteSpace(retValue) AndAlso Not retValue.StartsWith("-") Then
                retValue = "-" & retValue
            End If

        Catch ex As Exception
            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try

        '// Return results.
        Return retValue

    End Function

    Public Sub Dispose() Implements IDisposable.Dispose

        Try

        Catch ex As Exception
            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))

        Finally
            '// Force the garbage collector to do it's final release.
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Takes no parameters and returns text that is appended to the values log.
    ''' </summary>
    Public Delegate Function GetValuesLogDelegate() As String

    Public Shared Sub RunAppAsyncWithProgress(
                                             pv_AppLog As CAppLog,
                                             pv_AddressOfSubMain As CWinProgressDialog.SubDelegate,
                                             pv_ProgressTitle As String,
                                             pv_ProgressAllowCancel As Boolean,
                                             pv_ProgressStyle As WinProgressStyles,
                                             pv_ProgressEndStyle As WinProgressEndStyles,
                                             pv_ProgressMaxSteps As Integer
                                             )
        Try

            '// Instantiate and execute long running task.
            Using dlgProgress As New CWinProgressDialog(pv_AppLog.AppInfo.AppWinForm)

                ' While the dialog runs, SendMessage forwards every message to this worker as a
                ' progress report.
                pv_AppLog.AppInfo.AppBackgroundWorker = dlgProgress.BackgroundWorker

                dlgProgress.ShowProgressAsync(
                  pv_AddressOfSubMain,
                  pv_ProgressTitle,
                  pv_ProgressAllowCancel,
                  pv_ProgressStyle,
                  pv_ProgressEndStyle,
                  pv_ProgressMaxSteps
                  )
            End Using

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        Finally
            ' The worker ends with the dialog, so later messages are no longer forwarded to it.
            pv_AppLog.AppInfo.AppBackgroundWorker = Nothing
        End Try

    End Sub

    Public Shared Function TimestampMessage(pv_Message As String) As String

        '// Declare return variable.
        Dim retMessage As String = ""

        Try

            '// Prepend a timestamp to the message.
            retMessage = Now.ToString("MM/dd/yyyy HH:mm:ss:fff") & ": " & pv_Message

        Catch ex As Exception

            '// Throw exception.
            Throw New Exception(ex.xGetExceptionInfo(""))
        End Try

        '// Return the raw log message prepended with a timestamp.
        Return retMessage

    End Function

    ''' <summary>
    ''' This method is Shared and writes no log file, so it can run before any CAppLog exists.
    ''' </summary>
    Public Shared Sub HandleStartupException(
                                            pv_AppDesc As String,
                                            pv_Exception As Exception,
                                            pv_ShowUiPrompt As Boolean
                                            )
        Try

            '// Declare local variable.
            Dim strMsg As String

            '// Display message to user.
            strMsg = "An unexpected error occured during application startup and the program will now be closed."
            strMsg &= Environment.NewLine & Environment.NewLine
            strMsg &= pv_Exception.xGetExceptionStackTrace

            '// Show in console and also via a messagebox.
            Console.WriteLine(strMsg)
            ' The console always gets the message. The message box appears only when
            ' pv_ShowUiPrompt is set.
            If pv_ShowUiPrompt Then
                MessageBox.Show(strMsg, pv_AppDesc, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception

            '// Display exception message.
            Trace.WriteLine(ex.xGetExceptionInfo(""))
        End Try
    End Sub

End Class
