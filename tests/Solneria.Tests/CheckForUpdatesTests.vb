Imports System.Drawing
Imports Microsoft.Win32
Imports solneria.RLCloudAPILib
Imports Solneria.Tests.RLTestHelpers

' P6 under Xvfb: the control panel's grid and table, the manifests in Azurite, and the Windows paths
' C:\RLINSTALL and c:\RLDATA inside a temporary working folder.
Public Class CheckForUpdatesTests
    Implements IDisposable
    ''' <summary>
    ''' Cloud client that writes the manifest and installer blobs each test needs and deletes them
    ''' in Dispose.
    ''' </summary>
    Private ReadOnly m_Api As New RLCloudAPILib_AppendBlob
    ''' <summary>
    ''' Saved because the constructor changes the working directory, and Dispose must put it back
    ''' before the folder is removed.
    ''' </summary>
    Private ReadOnly m_OldDir As String = Directory.GetCurrentDirectory()
    Private ReadOnly m_Folder As String = NewTempDir()
    Private ReadOnly m_Form As New Form
    Private ReadOnly m_Dgv As New DataGridView
    ''' <summary>
    ''' Holds one row per message the update check writes. Messages reads its Message column, and
    ''' the Result column is typed Bitmap for the status images.
    ''' </summary>
    Private ReadOnly m_Dt As New DataTable
    ''' <summary>
    ''' A file that surely exists, named in the manifests so that its installed version can be read.
    ''' </summary>
    Private ReadOnly m_App As String = GetType(CheckForUpdates).Assembly.Location
    ''' <summary>
    ''' Every blob a test may write. Dispose deletes them all, so no manifest carries over into the
    ''' next test.
    ''' </summary>
    Private ReadOnly m_Blobs As String() = {"BetaAppVersion\RLAppClientManifest.txt", "BetaAppVersion\RLAppManifest.txt", "BetaAppVersion\RLInstaller.zip", "CurrentAppVersion\RLAppManifest.txt"}

    Public Sub New()
        EnsureContainer()
        ' Cleared first, so Db_ExpayRegistry starts with no stored settings.
        Registry.CurrentUser.DeleteSubKeyTree(RegKeyPCInput, False)
        ' The working directory changes before any c: path is created, so those paths land inside
        ' m_Folder.
        Directory.SetCurrentDirectory(m_Folder)
        Directory.CreateDirectory("c:/RLDATA")
        MonoLink("c:\RLDATA", True)
        MonoLink("C:\RLINSTALL\RLInstaller", True)
        For Each myPath As String In {"C:\RLINSTALL\RLControlPanel\RLAppClientManifest.txt", "C:\RLINSTALL\RLControlPanel\RLAppManifest.txt", "C:\RLINSTALL\RLInstaller.zip"}
            MonoLink(myPath)
        Next
        ' The status images of the control panel.
        For Each myName As String In {"blank", "warning", "check", "cancel"}
            MonoLink("C:\RLINSTALL\RLControlPanel\" & myName & ".bmp")
            ' An 8 by 8 bitmap is written under each status image name, one file per name.
            Using myBmp As New Bitmap(8, 8)
                myBmp.Save("C:/RLINSTALL/RLControlPanel/" & myName & ".bmp", Imaging.ImageFormat.Bmp)
            End Using
        Next
        m_Dt.Columns.Add("Result", GetType(Bitmap))
        For Each myCol As String In {"Message", "AppVersion", "AppFileDate"}
            m_Dt.Columns.Add(myCol)
        Next
        m_Form.Controls.Add(m_Dgv)
        m_Dgv.DataSource = m_Dt
        ' The form is shown so the bound grid creates its columns, which the AppVersion visibility
        ' assertion reads.
        m_Form.Show()
        ' Every test starts with a beta client manifest that lists client C01.
        PutBlob(m_Api, "BetaAppVersion\RLAppClientManifest.txt", "C01,beta client")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The old directory is restored first, because the current folder is deleted at the end.
        Directory.SetCurrentDirectory(m_OldDir)
        m_Form.Dispose()
        Registry.CurrentUser.DeleteSubKeyTree(RegKeyPCInput, False)
        For Each myBlob As String In m_Blobs
            m_Api.CloudDelete(myBlob)
        Next
        Run("rm", "-rf '" & m_Folder & "'")
    End Sub

    Private Function Messages() As List(Of String)
        Return m_Dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Message"))).ToList()
    End Function

    <Fact>
    Public Sub P6_RunCheckForUpdates_AllAppsAreCurrent()
        ' The beta client C01 is only part of this client's id.
        File.WriteAllText("c:/RLDATA/C011-expay.mdb", "")
        ' The manifest gives this file's real version, so the installed and manifest versions
        ' match and nothing needs installing.
        PutBlob(m_Api, "CurrentAppVersion\RLAppManifest.txt", m_App & "," & FileVersionInfo.GetVersionInfo(m_App).FileVersion)
        Dim myCheck As New CheckForUpdates(m_Dgv, m_Dt)
        Using myBoxes As New MsgBoxAnswerer("OK")
            ' With every app current, the check returns False, shows a single box and leaves
            ' Result empty.
            Assert.False(myCheck.RunCheckForUpdates("Test", True))
            Assert.Equal({"Install Updates: All Apps are Current"}, myBoxes.Texts)
        End Using
        Assert.Equal("", myCheck.Result)
        Assert.Equal({"Beta app client manifest download successful- C:\RLINSTALL\RLControlPanel\RLAppClientManifest.txt",
                      "CurrentAppVersion App manifest download successful- C:\RLINSTALL\RLControlPanel\RLAppManifest.txt"},
                     Messages().Where(Function(m) m.Contains("successful")))
        ' The row after the Installed App Info heading holds the app path.
        Assert.Equal(m_App, Messages().Item(Messages().IndexOf("                     Installed App Info") + 1))
        Assert.Contains(Messages(), Function(m) m.Trim() = "Manifest Info")
        Assert.True(m_Dgv.Columns("AppVersion").Visible)
        ' The check stored the folder where it found the client database as the current database
        ' path.
        Assert.Equal("c:\RLDATA", myCheck.Db_ExpayRegistry("GetSetting", "DB Path_Current", ""))
    End Sub

    <Fact>
    Public Sub P6_RunCheckForUpdates_BetaClientDownloadsAndUnzipsInstaller()
        ' A database named C01 matches the beta client manifest, so this run takes the beta path.
        File.WriteAllText("c:/RLDATA/C01-expay.mdb", "")
        PutBlob(m_Api, "BetaAppVersion\RLAppManifest.txt", m_App & ",9.9.9.9")
        Dim myZip As String = Path.Combine(m_Folder, "up.zip")
        Using myZipFile As New Ionic.Zip.ZipFile
            myZipFile.AddEntry("setup.txt", "install me")
            myZipFile.Save(myZip)
        End Using
        ' The installer blob is replaced by a real zip with one entry, and that entry's text is
        ' checked after extraction.
        m_Api.CloudDelete("BetaAppVersion\RLInstaller.zip")
        m_Api.CloudUpload("BetaAppVersion\RLInstaller.zip", myZip)
        Dim myCheck As New CheckForUpdates(m_Dgv, m_Dt)
        Using myBoxes As New MsgBoxAnswerer("OK")
            ' The run returns True, sets Result to Success and extracts the entry into the
            ' RLInstaller folder.
            Assert.True(myCheck.RunCheckForUpdates("Test", True))
            Assert.Equal({"Beta App Install: Client is selected for beta app install", "Install Updates: Ready to Install Updates",
                          "EVRIVEL Installer: Please download and extract RLInstaller.zip"}, myBoxes.Texts)
        End Using
        Assert.Equal("Success", myCheck.Result)
        Assert.Equal("install me", File.ReadAllText("C:/RLINSTALL/RLInstaller/setup.txt"))
        Dim myMsgs As List(Of String) = Messages()
        Assert.Contains("Client Id- C01 found in beta manifest", myMsgs)
        Assert.Contains(myMsgs, Function(m) m.StartsWith("Warning- Manifest version <> installed version"))
        Assert.Contains("BetaAppVersion Installer download successful- C:\RLINSTALL\RLInstaller\RLInstaller.exe", myMsgs)
        Assert.Contains("Unzip successful- C:\RLINSTALL\RLInstaller.zip", myMsgs)
    End Sub

    <Fact>
    Public Sub P6_RunCheckForUpdates_FailedInstallerUnzipRunsNoInstaller()
        File.WriteAllText("c:/RLDATA/C01-expay.mdb", "")
        PutBlob(m_Api, "BetaAppVersion\RLAppManifest.txt", m_App & ",9.9.9.9")
        ' An installer blob that is not a zip makes the unzip fail. The run returns False, Result
        ' is Error, and no installer box appears.
        PutBlob(m_Api, "BetaAppVersion\RLInstaller.zip", "not a zip")
        Dim myCheck As New CheckForUpdates(m_Dgv, m_Dt)
        Using myBoxes As New MsgBoxAnswerer("OK")
            Assert.False(myCheck.RunCheckForUpdates("Test", True))
            Assert.DoesNotContain(myBoxes.Texts, Function(t) t.StartsWith("EVRIVEL Installer"))
        End Using
        Assert.Equal("Error", myCheck.Result)
        Assert.Contains("Error unzipping BetaAppVersion installer- C:\RLINSTALL\RLInstaller.zip", Messages())
    End Sub

    <Fact>
    Public Sub P6_RunCheckForUpdates_MissingAppAndUserCancels()
        ' The manifest names a missing file, so its info is not found and an update is offered.
        ' Answering Cancel ends the run as Cancelled before the installer zip is downloaded.
        PutBlob(m_Api, "CurrentAppVersion\RLAppManifest.txt", Path.Combine(m_Folder, "NoSuchApp.exe") & ",1.0.0.0")
        Dim myCheck As New CheckForUpdates(m_Dgv, m_Dt)
        Using myBoxes As New MsgBoxAnswerer("Cancel")
            Assert.False(myCheck.RunCheckForUpdates("Test", True))
            Assert.Equal({"Install Updates: Ready to Install Updates", "Install Updates: Update Cancelled by User"}, myBoxes.Texts)
        End Using
        Assert.Equal("Cancelled", myCheck.Result)
        Assert.Contains(Path.Combine(m_Folder, "NoSuchApp.exe") & " Error- Information not found", Messages())
        Assert.False(File.Exists("C:\RLINSTALL\RLInstaller.zip"))
    End Sub

    <Fact>
    Public Sub P6_Db_ExpayRegistry_CreatesOnlyNewAndSavesOnlyExistingValues()
        Dim myCheck As New CheckForUpdates(m_Dgv, m_Dt)
        ' Only two boxes appear, both from writes. Saving a value that does not exist leaves it
        ' missing, and creating one that exists keeps the first value.
        Using myBoxes As New MsgBoxAnswerer("OK")
            ' Reading a missing value returns DBNull without a box; the two identical reads would
            ' otherwise add a second box.
            Assert.Equal(DBNull.Value, myCheck.Db_ExpayRegistry("GetSetting", "ClientId", ""))
            myCheck.Db_ExpayRegistry("SaveSetting", "ClientId", "C01")
            Assert.Equal(DBNull.Value, myCheck.Db_ExpayRegistry("GetSetting", "ClientId", ""))
            myCheck.Db_ExpayRegistry("CreateSetting", "ClientId", "C01")
            myCheck.Db_ExpayRegistry("CreateSetting", "ClientId", "C02")
            Assert.Equal("C01", myCheck.Db_ExpayRegistry("GetSetting", "ClientId", ""))
            myCheck.Db_ExpayRegistry("SaveSetting", "ClientId", "C03")
            ' A fresh clsUtilities reads C03, so the saved value lives in the registry, not in the
            ' CheckForUpdates instance.
            Assert.Equal("C03", New clsUtilities().Db_ExpayRegistry("GetSetting", "ClientId", ""))
            Assert.Equal({": Cannot find registry value key ClientId", ": Registry value key already exists ClientId"}, myBoxes.Texts)
        End Using
    End Sub
End Class
