Imports System.Reflection
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32
Imports Solneria.AppLib
Imports Solneria.AzCloudLib
Imports solneria.RLCloudAPILib
Imports Solneria.Tests.RLTestHelpers

' Helpers of the 006 tests: Azurite container, temp folders, Mono paths, message boxes.
Friend NotInheritable Class RLTestHelpers
    ''' <summary>
    ''' Registry key under HKEY_CURRENT_USER whose General subkey holds the settings the code under
    ''' test reads; tests delete it to start from no settings.
    ''' </summary>
    Friend Const RegKeyPCInput As String = "Software\VB and VBA Program Settings\PCInput"

    ' The container from-client that RLCloudAPILib_AppendBlob works in, made in Azurite.
    Friend Shared Sub EnsureContainer()
        ' CreateIfNotExists leaves an existing container alone, so repeated calls from each test
        ' constructor do no harm.
        Using myClient As New AzCloudClient(ServerOptions.GetAzCloudConnStringSolneria())
            Using myContainer As AzCloudContainer = myClient.GetContainer("from-client")
                myContainer.CreateIfNotExists()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The GUID keeps blobs of different tests apart; UniqueBlob("ClientBackup") gives
    ''' ClientBackup\t, 32 hex digits and .log, one level below the root.
    ''' </summary>
    Friend Shared Function UniqueBlob(pv_Root As String) As String
        Return pv_Root & "\t" & Guid.NewGuid.ToString("N") & ".log"
    End Function

    ' Mono 6.8 opens "C:\A\b" as C:/A/b, but File.Exists, Directory.Exists, GetFiles and File.Move's
    ' target look for one entry named "C:\A\b": a link joins the two. For a file C:/A/b points to
    ' "C:\A\b" (the code deletes that name before it writes the file); for a folder the other way.
    Friend Shared Sub MonoLink(pv_WinPath As String, Optional pv_IsFolder As Boolean = False)
        Dim myNested As String = pv_WinPath.Replace("\", "/")
        ' The nested parent folders are made so that ln has a place to create or find the nested
        ' entry.
        Directory.CreateDirectory(Path.GetDirectoryName(myNested))
        If pv_IsFolder Then
            ' -sfn replaces a link already at the target name without following it, so the call
            ' can be repeated on the same path.
            Run("ln", "-sfn '" & Path.GetFullPath(myNested) & "' '" & pv_WinPath & "'")
        Else
            Run("ln", "-sfn '" & Path.GetFullPath(pv_WinPath) & "' '" & myNested & "'")
        End If
    End Sub

    Friend Shared Sub Run(pv_Program As String, pv_Args As String)
        ' UseShellExecute False starts ln directly, and WaitForExit makes sure the link exists
        ' before the caller goes on.
        Using myProc As Process = Process.Start(New ProcessStartInfo(pv_Program, pv_Args) With {.UseShellExecute = False})
            myProc.WaitForExit()
        End Using
    End Sub

    Friend Shared Function ReadBlob(pv_Api As RLCloudAPILib_AppendBlob, pv_Blob As String) As String
        ' GetTempFileName creates an empty file that the download then fills; Finally removes it
        ' even when the download or the read throws.
        Dim myFile As String = Path.GetTempFileName()
        Try
            pv_Api.CloudDownload(pv_Blob, myFile)
            Return File.ReadAllText(myFile)
        Finally
            File.Delete(myFile)
        End Try
    End Function

    ' Uploads pv_Text as the blob pv_Blob, replacing one already there.
    Friend Shared Sub PutBlob(pv_Api As RLCloudAPILib_AppendBlob, pv_Blob As String, pv_Text As String)
        Dim myFile As String = Path.GetTempFileName()
        File.WriteAllText(myFile, pv_Text)
        ' Deleting first is needed because CloudUpload does not replace a blob that is already
        ' there, as the first test shows.
        pv_Api.CloudDelete(pv_Blob)
        pv_Api.CloudUpload(pv_Blob, myFile)
        File.Delete(myFile)
    End Sub
End Class

' Answers the message boxes of the code under test: a WinForms timer of the test's thread ticks in
' their modal loop, notes each text and presses the button named pv_Answer (OK / Cancel).
Friend Class MsgBoxAnswerer
    Implements IDisposable
    ''' <summary>
    ''' One entry per box seen, as caption, colon, space and text; a box with no caption yields ":
    ''' text".
    ''' </summary>
    Public ReadOnly Texts As New List(Of String)
    Public Answer As String
    ''' <summary>
    ''' A WinForms timer raises Tick on the thread that created it, through the message loop the
    ''' modal box runs, so it can act while the code under test is blocked showing the box.
    ''' </summary>
    Private WithEvents m_Timer As New Timer With {.Interval = 100}

    Public Sub New(pv_Answer As String)
        Answer = pv_Answer
        m_Timer.Start()
    End Sub

    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        ' ToList takes a copy, because clicking or closing a form changes OpenForms while the loop
        ' runs.
        For Each myForm As Form In Application.OpenForms.Cast(Of Form).ToList()
            If myForm.GetType().Name <> "MessageBoxForm" OrElse Not myForm.Visible Then Continue For
            ' The message text is read by reflection from the private field msgbox_text of that
            ' form type, so this depends on the internals of that WinForms implementation.
            Texts.Add(myForm.Text & ": " & CStr(myForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(myForm)))
            Dim myButton As Button = myForm.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = Answer)
            ' A box with no button of that caption is closed instead, so the code under test is
            ' not left waiting.
            If myButton Is Nothing Then myForm.Close() Else myButton.PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the timer stops it, so boxes shown afterwards are no longer answered.
        m_Timer.Dispose()
    End Sub
End Class

''' <summary>
''' Runs against the Azurite storage emulator; the constructor makes sure the from-client container
''' exists, then builds a fresh API object for each test.
''' </summary>
Public Class RLCloudAPILibTests
    Private ReadOnly m_Api As RLCloudAPILib_AppendBlob
    ''' <summary>
    ''' Title and version of the test assembly, which the log and trace formats write into their
    ''' output.
    ''' </summary>
    Private ReadOnly m_AppInfo As New AssemblyInfo(GetType(RLCloudAPILibTests).Assembly)

    Public Sub New()
        EnsureContainer()
        m_Api = New RLCloudAPILib_AppendBlob
    End Sub

    <Fact>
    Public Sub P1_AppendBlob_AppendDownloadUploadRenameDelete()
        Dim myBlob As String = UniqueBlob("AppLogs\ExpayPlus")
        Dim myUp As String = UniqueBlob("ClientBackup")
        Dim myNew As String = UniqueBlob("AppLogs\Expay")
        ' Each string is appended as given, with no separator added: "one"+CRLF and "two"+CRLF are
        ' 5 bytes each, so the blob holds 10 bytes.
        Assert.Equal("CloudAppend Successful", m_Api.CloudAppend(myBlob, New List(Of String) From {"one" & vbCrLf, "two" & vbCrLf}))
        Assert.True(m_Api.CloudAppendBlobExists(myBlob))
        Assert.Equal(10L, m_Api.CloudGetBlobSize(myBlob))
        Assert.Equal("one" & vbCrLf & "two" & vbCrLf, ReadBlob(m_Api, myBlob))

        Dim myFile As String = Path.GetTempFileName()
        File.WriteAllText(myFile, "abc")
        ' Unlike the other calls, CloudUpload reports success with an empty string.
        Assert.Equal("", m_Api.CloudUpload(myUp, myFile))
        Assert.Equal("abc", ReadBlob(m_Api, myUp))
        ' Upload never replaces a blob that is there.
        File.WriteAllText(myFile, "longer text")
        m_Api.CloudUpload(myUp, myFile)
        Assert.Equal(3L, m_Api.CloudGetBlobSize(myUp))
        File.Delete(myFile)

        ' After a rename only the new name exists, holding the same content.
        Assert.Equal("Success", m_Api.CloudRename(myBlob, myNew))
        Assert.False(m_Api.CloudAppendBlobExists(myBlob))
        Assert.Equal("one" & vbCrLf & "two" & vbCrLf, ReadBlob(m_Api, myNew))
        Assert.Equal("Success", m_Api.CloudDelete(myNew))
        Assert.Equal("Success", m_Api.CloudDelete(myUp))
        Assert.False(m_Api.CloudAppendBlobExists(myNew))
        ' Deleting a missing blob returns an empty string instead of "Success", and the size of a
        ' missing blob reads as 0 rather than raising an error.
        Assert.Equal("", m_Api.CloudDelete(myNew))
        Assert.Equal(0L, m_Api.CloudGetBlobSize(myNew))
    End Sub

    <Fact>
    Public Sub P1_BlobNamesOutsideTheValidRoots_AreRefused()
        ' Accepted: a named folder under AppLogs, and a file straight under CurrentAppVersion.
        Assert.True(m_Api.VerifyAppendBlobRoot("AppLogs\ReportViewer_G2N0003\a.log"))
        Assert.True(m_Api.VerifyAppendBlobRoot("CurrentAppVersion\RLInstaller.zip"))
        ' Refused: an unknown root, a name with no folder, AppLogs with no subfolder, and an extra
        ' level under AppLogs\Expay.
        For Each myName As String In {"Other\a.log", "a.log", "AppLogs\a.log", "AppLogs\Expay\sub\a.log"}
            Assert.False(m_Api.VerifyAppendBlobRoot(myName), myName)
        Next
        Dim myBlob As String = UniqueBlob("Other")
        ' The error names the refused blob, and the blob is not created.
        Assert.Equal("Error in CloudAppend root name " & myBlob, m_Api.CloudAppend(myBlob, New List(Of String) From {"x"}))
        Assert.Equal("Error in CloudAppend root name /", m_Api.CloudAppend("/", New List(Of String) From {"x"}))
        Assert.False(m_Api.CloudAppendBlobExists(myBlob))
        ' Upload, download and delete check the root first, so the error comes back even though
        ' "x" is no real local file.
        Assert.StartsWith("Error in CloudUpload root name", m_Api.CloudUpload(myBlob, "x"))
        Assert.StartsWith("Error in CloudDownload root name", m_Api.CloudDownload(myBlob, "x"))
        Assert.StartsWith("Error in CloudDelete root name", m_Api.CloudDelete(myBlob))
    End Sub

    <Fact>
    Public Sub P1_CloudRename_RefusesTakenTargetMissingSourceAndForeignRoot()
        Dim mySrc As String = UniqueBlob("ClientBackup")
        Dim myTaken As String = UniqueBlob("ClientBackup")
        m_Api.CloudAppend(mySrc, New List(Of String) From {"src"})
        m_Api.CloudAppend(myTaken, New List(Of String) From {"taken"})
        Try
            ' A taken target is refused and keeps its own content.
            Assert.Equal("Error in CloudRename blob already exists- " & myTaken, m_Api.CloudRename(mySrc, myTaken))
            Assert.Equal("taken", ReadBlob(m_Api, myTaken))
            Dim myMissing As String = UniqueBlob("ClientBackup")
            Assert.Equal("Error in CloudRename source blob does not exists- " & myMissing, m_Api.CloudRename(myMissing, UniqueBlob("ClientBackup")))
            ' A target outside the valid roots is refused, the message names the source, and the
            ' source stays in place.
            Assert.Equal("Error in CloudRename root name " & mySrc, m_Api.CloudRename(mySrc, UniqueBlob("Other")))
            Assert.True(m_Api.CloudAppendBlobExists(mySrc))
        Finally
            ' Cleanup sits in Finally so failed asserts do not leave blobs behind.
            m_Api.CloudDelete(mySrc)
            m_Api.CloudDelete(myTaken)
        End Try
    End Sub

    <Fact>
    Public Sub P2_LogFormat_BothFormatsAppendLinesToTheCloudLog()
        Dim myLog As New clsLogFormat
        Dim myBlob As String = UniqueBlob("AppLogs\ExpayPlus")
        ' HandleAppendCloudLog_FormatMsg turns a message and a category into the field list of one
        ' log line; two of them give two lines.
        Dim myLines As New List(Of List(Of String)) From {myLog.HandleAppendCloudLog_FormatMsg("started", "Info"), myLog.HandleAppendCloudLog_FormatMsg("ended", "Info")}
        Assert.Equal("", myLog.FormatLog_v20200825(myBlob, m_AppInfo, "C01", "E7", myLines))
        Dim myRead As String() = ReadBlob(m_Api, myBlob).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, myRead.Length)
        Dim myFields As String() = myRead(1).Split("|"c)
        ' Each line splits on "|" into one more field than LogSchema_Generic has entries.
        Assert.Equal(myLog.LogSchema_Generic.Count + 1, myFields.Length)
        ' Field positions: 0 blob name, 3 client id, 4 employee id, 11 message, 12 category; the
        ' next assert reads the assembly version from field 9.
        Assert.Equal({myBlob, "C01", "E7", "ended", "Info"}, {myFields(0), myFields(3), myFields(4), myFields(11), myFields(12)})
        Assert.Equal(m_AppInfo.Version.ToString, myFields(9))
        ' A machine with no IPv4 address still logs, with that field empty.
        DirectCast(GetType(clsLogFormat).GetField("m_lstOfIPAddresses", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(myLog), List(Of String)).Clear()
        Assert.Equal("", myLog.FormatLog_v20200825(myBlob, m_AppInfo, "C01", "E7", myLines))
        ' The newest line is the last one; field 8 is where the address goes, and here it is
        ' empty.
        Assert.Equal("", ReadBlob(m_Api, myBlob).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Last().Split("|"c)(8))
        m_Api.CloudDelete(myBlob)

        Dim myDates As New DataTable
        ' The transmit format reads these three columns from the table it is given.
        myDates.Columns.Add("CheckDate", GetType(Date))
        myDates.Columns.Add("PeriodEndDate", GetType(Date))
        myDates.Columns.Add("JobTicketNbr", GetType(Integer))
        myDates.Rows.Add(#2024-03-08#, #2024-03-02#, 42)
        myBlob = UniqueBlob("AppLogs\ExpayPlusTransmit")
        ' Each string in the list becomes one line, here two.
        Assert.Equal("", myLog.FormatTransmitLog_v20200901(myBlob, m_AppInfo, "C01", myDates, New List(Of String) From {"sent", "done"}, "Transmit"))
        myRead = ReadBlob(m_Api, myBlob).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, myRead.Length)
        myFields = myRead(0).Split("|"c)
        Assert.Equal(myLog.LogSchema_Transmit.Count + 1, myFields.Length)
        ' Field positions: 3 client id, 10 check date in the current culture's short date form, 12
        ' job ticket, 13 message, 14 category.
        Assert.Equal({"C01", #2024-03-08#.ToShortDateString, "42", "sent", "Transmit"}, {myFields(3), myFields(10), myFields(12), myFields(13), myFields(14)})
        m_Api.CloudDelete(myBlob)
    End Sub

    <Fact>
    Public Sub P2_LogFormat_EmptyListRefusedRootAndMissingIds()
        Dim myLog As New clsLogFormat
        Dim myBlob As String = UniqueBlob("AppLogs\Expay")
        ' An empty list writes nothing, creates no blob and still returns an empty string.
        Assert.Equal("", myLog.FormatLog_v20200825(myBlob, m_AppInfo, "C01", "E7", New List(Of List(Of String))))
        Assert.False(m_Api.CloudAppendBlobExists(myBlob))
        ' An error from the API comes back inside this prefix instead of being thrown.
        Assert.Equal("Error in myRLCloudLibAPI.CloudAppend- Error in CloudAppend root name Other\x.log",
                     myLog.FormatLog_v20200825("Other\x.log", m_AppInfo, "C01", "E7", New List(Of List(Of String)) From {myLog.HandleAppendCloudLog_FormatMsg("m", "c")}))
        ' No client id given: the one of the Expay registry, else NoClientId; no employee id: NoEmpId.
        Registry.CurrentUser.DeleteSubKeyTree(RegKeyPCInput, False)
        Try
            myLog.FormatLog_v20200825(myBlob, m_AppInfo, "", "", New List(Of List(Of String)) From {myLog.HandleAppendCloudLog_FormatMsg("m1", "c")})
            Registry.CurrentUser.CreateSubKey(RegKeyPCInput & "\General").SetValue("ClientId", "REG9")
            ' A blank client id " " counts as missing, so the registry value REG9 fills it; the
            ' first line was written before that value existed.
            myLog.FormatLog_v20200825(myBlob, m_AppInfo, " ", "E1", New List(Of List(Of String)) From {myLog.HandleAppendCloudLog_FormatMsg("m2", "c")})
            Dim myRead As String() = ReadBlob(m_Api, myBlob).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal({"NoClientId", "NoEmpId"}, myRead(0).Split("|"c).Skip(3).Take(2))
            Assert.Equal({"REG9", "E1"}, myRead(1).Split("|"c).Skip(3).Take(2))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(RegKeyPCInput, False)
            m_Api.CloudDelete(myBlob)
        End Try
    End Sub

    <Fact>
    Public Sub P3_Utilities_ManifestClientIdsRegistryAndCloudLog()
        Dim myUtil As New clsUtilities
        Dim myFolder As String = NewTempDir()
        Dim myBoxes As New MsgBoxAnswerer("OK")
        Try
            ' Manifest lines are client id, comma, name; the "no comma" line is skipped.
            PutBlob(m_Api, "CurrentAppVersion\RLEnableExpayPlusManifest.txt", "C01,Client One" & vbCrLf & "C03,Client Three" & vbCrLf & "no comma" & vbCrLf & "C0,Part of C01")
            MonoLink(myFolder & "/m\RLEnableExpayPlusManifest.txt")
            Dim myManifest As List(Of List(Of String)) = myUtil.GetEnableExpayPlusManifest(myFolder & "/m")
            ' Only the first field of each line is kept as the id, and "C0" stays an id of its
            ' own.
            Assert.Equal({"C01", "C03", "C0"}, myManifest.Select(Function(l) l(0)))

            ' With no database files in the folder no id is valid, giving an empty string.
            Assert.Equal("", myUtil.GetValidClientIds(myManifest, myFolder))
            For Each myId As String In {"C01", "C02", "C03"}
                File.WriteAllText(Path.Combine(myFolder, myId & "-expay.mdb"), "")
            Next
            ' An id is valid only when the manifest lists it and an id-expay.mdb file exists: C02
            ' has a file but no manifest line, C0 a line but no file of its own, and the rest are
            ' joined with ", ".
            Assert.Equal("C01, C03", myUtil.GetValidClientIds(myManifest, myFolder))

            Registry.CurrentUser.DeleteSubKeyTree(RegKeyPCInput, False)
            ' A missing key gives the default passed in.
            Assert.Equal("", myUtil.Db_ExpayRegistry("GetSetting", "DB Path", ""))
            Registry.CurrentUser.CreateSubKey(RegKeyPCInput & "\General").SetValue("DB Path", "c:\RLDATA")
            Assert.Equal("c:\RLDATA", myUtil.Db_ExpayRegistry("GetSetting", "DB Path", ""))
            ' A value absent from an existing key comes back as DBNull.Value, not as the default.
            Assert.Equal(DBNull.Value, myUtil.Db_ExpayRegistry("GetSetting", "ClientId", ""))

            Dim myBlob As String = UniqueBlob("AppLogs\RLInstaller")
            Dim myLocal As String = Path.Combine(myFolder, "log.txt")
            m_Api.CloudAppend(myBlob, New List(Of String) From {"line" & vbCrLf})
            ' Downloads the blob into the local file and reports "Success".
            Assert.Equal("Success", myUtil.GetCloudLog(myBlob, myLocal))
            m_Api.CloudDelete(myBlob)
            File.WriteAllText(myLocal, "stale")
            ' For a missing blob the error text is returned and one message box with an empty
            ' caption is shown and answered.
            Assert.Equal("Error in CloudDownload blob does not exist- " & myBlob, myUtil.GetCloudLog(myBlob, myLocal))
            Assert.Equal({": Error downloading " & myBlob}, myBoxes.Texts)
        Finally
            myBoxes.Dispose()
            Registry.CurrentUser.DeleteSubKeyTree(RegKeyPCInput, False)
            Directory.Delete(myFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub P4_TraceLog_WritesAndClearsOnlyTheUsersOldLogs()
        ' The logs folder is not created here; GetFiles below finds it, so the trace log creates
        ' it.
        Dim myFolder As String = Path.Combine(NewTempDir(), "logs")
        Dim myBoxes As New MsgBoxAnswerer("OK")
        Try
            Dim myTrace As New clsTraceLog(m_AppInfo, "Caller", "Other", myFolder)
            myTrace.OpenLog()
            myTrace.WriteLog("hello trace")
            myTrace.CloseLog()
            Dim myLog As String = Directory.GetFiles(myFolder).Single()
            ' Name parts: assembly title, date as 8 digits, underscore, time as 6 digits, user
            ' name, then the two names given to the constructor.
            Assert.Matches("^" & m_AppInfo.Title & "-\d{8}_\d{6}-" & Environment.UserName & "-Caller-Other\.log$", Path.GetFileName(myLog))
            Assert.StartsWith("hello trace (", File.ReadAllText(myLog))

            Dim myOldMine As String = Path.Combine(myFolder, "old-" & Environment.UserName & ".log")
            Dim myRecentMine As String = Path.Combine(myFolder, "recent-" & Environment.UserName & ".log")
            Dim myOldOther As String = Path.Combine(myFolder, "old-someoneelse.log")
            ' Pairs of path and age in days, applied through the last write time.
            For Each myItem In {Tuple.Create(myOldMine, 40), Tuple.Create(myRecentMine, 20), Tuple.Create(myOldOther, 40)}
                File.WriteAllText(myItem.Item1, "x")
                ' Mono takes a file's creation time from its last write time when that is older.
                File.SetLastWriteTime(myItem.Item1, Now.AddDays(-myItem.Item2))
            Next
            myTrace.ClearLogs()
            ' Only the 40-day-old file with the user's name is gone; the 20-day-old one, another
            ' user's old file and the current log remain.
            Assert.Equal({myLog, myOldOther, myRecentMine}.OrderBy(Function(s) s), Directory.GetFiles(myFolder).OrderBy(Function(s) s))
            Assert.Empty(myBoxes.Texts)
        Finally
            myBoxes.Dispose()
            ' Removing the parent temp folder takes the logs folder with it.
            Directory.Delete(Path.GetDirectoryName(myFolder), True)
        End Try
    End Sub
End Class
