Imports System.Collections
Imports Solneria.AppLib

''' <summary>
''' 001 AppLib jobs L1-L6: environment, run statistics, temp log file, simple log, logging options,
''' caller info.
''' </summary>
Public Class AppLibTests
    <Fact>
    Public Sub L1_EnvironmentInfo_ReadsUserAndTemp()
        ' Each test makes its own temp folder and removes it in Finally, so no run sees files left
        ' by another.
        Dim lv_Dir As String = NewTempDir()
        Try
            Dim lv_Env As EnvironmentInfo = NewEnv(lv_Dir)
            Assert.Equal("t.user-1", lv_Env.WinUserName)
            ' The cleaned user name drops the dot and the hyphen of "t.user-1" and keeps the
            ' letters and digits, giving "tuser1".
            Assert.Equal("tuser1", lv_Env.WinUserNameCleaned)
            Assert.Equal("PC1", lv_Env.WinUserMachineName)
            Assert.Equal("t.user-1@DOM.com", lv_Env.WinUserDomainEmail)
            ' The kit spells the key "Temp" and the next test spells it "TEMP"; both are found,
            ' and SOLNERIA is added below that folder.
            Assert.Equal(Path.Combine(lv_Dir, "SOLNERIA"), lv_Env.WinUserTempFolderpath)
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L1_EnvironmentInfo_WithoutTempThrows_WithoutDomainHasNoEmail()
        ' With no TEMP entry the constructor throws, and its message names <TEMP>.
        Dim lv_Ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New EnvironmentInfo(New Hashtable From {{"USERNAME", "u"}}))
        Assert.Contains("<TEMP>", lv_Ex.Message)
        Dim lv_Env As New EnvironmentInfo(New Hashtable From {{"TEMP", Path.GetTempPath()}, {"USERNAME", "u"}})
        ' Without USERDOMAIN the e-mail stays Nothing instead of being built with an empty domain.
        Assert.Null(lv_Env.WinUserDomainEmail)
    End Sub

    <Fact>
    Public Sub L2_AppLogStats_ClientIdsTimesAndDetail()
        Dim lv_Stats As New AppLogStats
        ' Client ids drop duplicates, keep the order of first adding and join with "-": 07, 08, 07
        ' gives "07-08".
        lv_Stats.AddClientId("07")
        lv_Stats.AddClientId("08")
        lv_Stats.AddClientId("07")
        Assert.Equal("07-08", lv_Stats.ClientIds)
        ' ElapsedTime stays Nothing until SetEndTime. CurrentElapsedTime is measured without an
        ' end time.
        Assert.Null(lv_Stats.ElapsedTime)
        lv_Stats.SetEndTime()
        Assert.True(TimeSpan.Parse(lv_Stats.ElapsedTime) >= TimeSpan.Zero)
        Assert.True(TimeSpan.Parse(lv_Stats.CurrentElapsedTime) >= TimeSpan.Zero)
        ' With no unhandled exception the detail is an empty string, not Nothing.
        Assert.Equal("", lv_Stats.UnhandledExceptionDetail)
        lv_Stats.UnhandledException = Thrown("boom in run")
        Assert.Contains("boom in run", lv_Stats.UnhandledExceptionDetail)
    End Sub

    <Fact>
    Public Sub L2_FinalizeStats_Precedence()
        ' An unhandled exception outranks handled ones and gives the "unexpected error" text.
        Dim lv_Stats As New AppLogStats With {.HandledExceptionCount = 2, .UnhandledException = Thrown("x")}
        lv_Stats.FinalizeStats()
        Assert.Equal(AppLogResultTypes.Failure, lv_Stats.ResultType)
        Assert.Equal("An unexpected error occurred.", lv_Stats.Result)
        lv_Stats = New AppLogStats With {.HandledExceptionCount = 3}
        ' Handled exceptions override an explicit Success, and the text carries their count: 3
        ' gives "3 handled exceptions...".
        lv_Stats.SetResult(AppLogResultTypes.Success)
        lv_Stats.FinalizeStats()
        Assert.Equal(AppLogResultTypes.Failure, lv_Stats.ResultType)
        Assert.Equal("3 handled exceptions were logged while the app was running.", lv_Stats.Result)
        lv_Stats = New AppLogStats
        ' An explicit Failure with no exceptions gives the generic failure text.
        lv_Stats.SetResult(AppLogResultTypes.Failure)
        lv_Stats.FinalizeStats()
        Assert.Equal(AppLogResultTypes.Failure, lv_Stats.ResultType)
        Assert.Equal("The application failed.", lv_Stats.Result)
        lv_Stats = New AppLogStats
        ' With nothing set, FinalizeStats defaults to Success.
        lv_Stats.FinalizeStats()
        Assert.Equal(AppLogResultTypes.Success, lv_Stats.ResultType)
        Assert.Equal("The application completed successfully.", lv_Stats.Result)
    End Sub

    <Fact>
    Public Sub L3_AppLogFile_WritesUnderUserAppTemp()
        Dim lv_Dir As String = NewTempDir()
        Try
            Dim lv_Stats As New AppLogStats
            Dim lv_File As New AppLogFile(NewApp(), NewEnv(lv_Dir), lv_Stats)
            ' The folder and file names use "SolneriaTests" without the dot, while the log text
            ' keeps "Solneria.Tests".
            Assert.Equal(Path.Combine(lv_Dir, "SOLNERIA", "SolneriaTests D Test"), lv_File.UsersAppTempFolderpath)
            Assert.Equal($"SolneriaTests D Test_tuser1_{lv_Stats.StartTime:yyyyMMdd_HHmmss}_Temp_Log.txt", lv_File.Filename)
            ' The constructor creates the folder but not the file; the first Write creates the
            ' file.
            Assert.True(Directory.Exists(lv_File.UsersAppTempFolderpath))
            Assert.False(File.Exists(lv_File.Filepath))
            lv_File.Write("a")
            lv_File.WriteLine()
            lv_File.WriteLine("{0}+{1}", "b", "c")
            ' A single argument is written as it is, so "{plain}" is not treated as a format
            ' string. Only the overload with arguments formats, as "{0}+{1}" with "b", "c" gives
            ' "b+c".
            lv_File.Write("{plain}")
            Assert.Equal("a" & Environment.NewLine & "b+c" & Environment.NewLine & "{plain}", File.ReadAllText(lv_File.Filepath))
            ' ExploreToFolder hands the folder path to explorer.exe. ExplorerOpened returns the
            ' path explorer was given.
            Assert.Equal(lv_File.UsersAppTempFolderpath, ExplorerOpened(lv_Dir, AddressOf lv_File.ExploreToFolder))
            Directory.Delete(lv_File.UsersAppTempFolderpath, True)
            ' Once the folder is gone, ExploreToFolder throws instead of opening anything.
            Assert.ThrowsAny(Of Exception)(Sub() lv_File.ExploreToFolder())
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L4_CSimpleLog_WritesThroughItsDelegate()
        Dim lv_Dir As String = NewTempDir()
        Try
            Dim lv_Stats As New AppLogStats
            Dim lv_Log As New CSimpleLog(lv_Dir, NewApp(), NewEnv(lv_Dir), lv_Stats)
            ' CSimpleLog puts its file straight into the folder it is given, with no SOLNERIA
            ' subfolder.
            Assert.Equal(Path.Combine(lv_Dir, $"SolneriaTests D Test_tuser1_{lv_Stats.StartTime:yyyyMMdd_HHmmss}_Temp_Log.txt"), lv_Log.Filepath)
            ' WriteLogAddress gives a delegate bound to this log. Calling it and calling WriteLog
            ' each append one line.
            Dim lv_Write As CSimpleLog.WriteLogDelegate = lv_Log.WriteLogAddress
            lv_Write("first")
            lv_Log.WriteLog("second")
            Dim lv_Lines() As String = File.ReadAllLines(lv_Log.Filepath)
            Assert.Equal(2, lv_Lines.Length)
            Assert.EndsWith("...first", lv_Lines(0))
            Assert.EndsWith("...second", lv_Lines(1))
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L5_LoggingOptions_FromXmlAndPresets()
        Dim lv_Dir As String = NewTempDir()
        Try
            Dim lv_Deliver As String = Path.Combine(lv_Dir, "a", "deliver")
            Dim lv_Xml As String = Path.Combine(lv_Dir, "opts.xml")
            ' Booleans in the XML are Y/N; the level and delivery method are enum names.
            File.WriteAllText(lv_Xml, $"<LoggingOptions><LogLevelMax>Level_3</LogLevelMax><LogToConsole>Y</LogToConsole><DeliveryMethod>None</DeliveryMethod><DeliveryOnlyOnFailure>N</DeliveryOnlyOnFailure><DeliveryFolderpath>{lv_Deliver}</DeliveryFolderpath></LoggingOptions>")
            Dim lv_Opts As New LoggingOptions(lv_Xml)
            Assert.Equal(AppLogMessageLevels.Level_3, lv_Opts.LogLevelMax)
            Assert.True(lv_Opts.LogToConsole)
            Assert.False(lv_Opts.DeliveryOnlyOnFailure)
            Assert.Equal(AppLogDeliveryMethods.None, lv_Opts.DeliveryMethod)
            ' Reading the options creates DeliveryFolderpath, including its missing parent "a".
            Assert.True(Directory.Exists(lv_Deliver))
            ' The sender address is absent from the XML, so it keeps its default.
            Assert.Equal("logsender@mail.example", lv_Opts.DeliverySMTPSendEmailFrom)
            lv_Opts = New LoggingOptions(LoggingOptionsTypes.WinAppAtClient)
            Assert.Equal(AppLogDeliveryMethods.AzCloud, lv_Opts.DeliveryMethod)
            Assert.True(lv_Opts.DeliveryOnlyOnFailure)
            Assert.Equal("", lv_Opts.DeliveryFolderpath)
            ' With an empty DeliveryFolderpath, CreateDeliveryFolderpath throws.
            Assert.ThrowsAny(Of Exception)(Sub() lv_Opts.CreateDeliveryFolderpath())
            lv_Opts.DeliveryFolderpath = Path.Combine(lv_Dir, "b", "c")
            lv_Opts.CreateDeliveryFolderpath()
            Assert.True(Directory.Exists(lv_Opts.DeliveryFolderpath))
            ' A preset value of 0 yields no delivery.
            Assert.Equal(AppLogDeliveryMethods.None, New LoggingOptions(CType(0, LoggingOptionsTypes)).DeliveryMethod)
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L6_StandardOptions_PopulateWithCallerInfo()
        Using lv_Form As New Form
            Dim lv_Opts As New StandardOptions
            ' With an empty second argument, ClientId becomes "SOLNERIA" and the form is kept by
            ' reference.
            lv_Opts.PopulateWithCallerInfo(GetType(AppLibTests).Assembly, "", Environment.GetEnvironmentVariables(), lv_Form)
            Assert.Same(lv_Form, lv_Opts.CallingWinForm)
            Assert.Equal("SOLNERIA", lv_Opts.ClientId)
        End Using
    End Sub
End Class
