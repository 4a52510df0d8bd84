Imports Solneria.AppLib
Imports solneria.RLCloudAPILib

' An application at a client: a run log (WinAppAtClient) and one line in a cloud log.
Module Program
    Sub Main()
        ' Windows always sets TEMP and USERNAME; elsewhere .NET gives them.
        Dim myEnv As IDictionary = Environment.GetEnvironmentVariables()
        If Not myEnv.Contains("TEMP") Then myEnv("TEMP") = IO.Path.GetTempPath()
        If Not myEnv.Contains("USERNAME") Then myEnv("USERNAME") = Environment.UserName
        Dim myLog As New CAppLog(AppUiModes.Unmanned, New AppInfo(Reflection.Assembly.GetExecutingAssembly()), New EnvironmentInfo(myEnv), LoggingOptionsTypes.WinAppAtClient)
        AddHandler myLog.OnClose, Sub(pv_Message) Console.WriteLine(pv_Message)
        Dim myLogFile As String = myLog.AppLogFile.Filepath
        Console.WriteLine("Run log: " & myLogFile)
        myLog.SendMessage("Example started.")

        ' Azurite starts empty: the container of the cloud logs comes first.
        ServerOptions.GetAzCloudClientSolneria().GetContainer("from-client").CreateIfNotExists()
        Dim myCloudLog As New clsLogFormat
        Dim myBlob As String = "AppLogs\ExpayPlus\Example.log"
        Dim myLine As New List(Of List(Of String)) From {myCloudLog.HandleAppendCloudLog_FormatMsg("Example ran.", "Info")}
        Dim myResult As String = myCloudLog.FormatLog_v20200825(myBlob, My.Application.Info, "C01", "E01", myLine)
        Dim myText As String = "Cloud log " & myBlob & ": " & If(myResult = "", "line appended", myResult)
        myLog.SendMessage(myText)
        Console.WriteLine(myText)
        myLog.SendMessage("Example done.")

        myLog.Close()
        Console.WriteLine("Run log kept: " & IO.File.Exists(myLogFile))
    End Sub
End Module
