Imports Solneria.AppLib
Imports Solneria.AzCloudLib
Imports Solneria.ExpayLib
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' 001 AppLib ServerOptions jobs L13, L14, L16, L18, L19. Nothing here reads a hidden value: the
''' Azure members take the AzCloudSolneria setting of App.config (Azurite).
''' </summary>
Public Class ServerOptionsTests
    <Fact>
    Public Sub L13_ServerRules()
        ' Four dot-joined parts; the table name, which itself holds a dot, is double-quoted.
        Assert.Equal("AS400_814.[S7811E7X].RLPAYDTA.""PR.EMAIL""", ServerOptions.GetSqlIbmLinkedTableName("RLPAYDTA", ServerOptions.IbmEmailTable))
        ' The SQL timeout is a fixed 90 seconds.
        Assert.Equal(TimeSpan.FromSeconds(90), ServerOptions.GetSqlTimeOut())
        Assert.True(CBool(ServerOptions.PdfViewerUserIsAdmin("asmith")))
        ' Only the exact listed form of the user name passes; an upper-case form with a trailing
        ' space and a shorter name both fail.
        Assert.False(CBool(ServerOptions.PdfViewerUserIsAdmin("ASMITH ")))
        Assert.False(CBool(ServerOptions.PdfViewerUserIsAdmin("SMITH")))
        Using lv_Key As Solneria.CryptLib.CCryptKey = ServerOptions.GetRptVwrCCryptKey("C1")
            ' The key is the first 8 characters of the client id followed by
            ' RptVwrClientKeySuffix.
            Assert.Equal(("C1" & ServerOptions.RptVwrClientKeySuffix).Substring(0, 8), lv_Key.GetKey)
        End Using
    End Sub

    <Fact>
    Public Sub L13_GetCheckoutFlagsLib_MapsProdAndTestOnly()
        ' Only the production and test libraries map to a flags library; another one, such as the
        ' Expay library, raises an error that names it.
        Assert.Equal("RLFLAGS", ServerOptions.GetCheckoutFlagsLib(ServerOptions.IbmConnLibProd))
        Assert.Equal("RLTSTDTA", ServerOptions.GetCheckoutFlagsLib(ServerOptions.IbmConnLibTest))
        Dim lv_Ex As Exception = Assert.ThrowsAny(Of Exception)(Function() ServerOptions.GetCheckoutFlagsLib(ServerOptions.IbmConnLibExpay))
        Assert.Contains("Flags lib not setup", lv_Ex.Message)
        Assert.Contains("RLTSTDTAX1", lv_Ex.Message)
    End Sub

    <Fact>
    Public Sub L13_GetRemoteFolderpath_Branches()
        ' An FTP upload of report viewer files goes to the root "/".
        Assert.Equal("/", ServerOptions.GetRemoteFolderpath(RemoteLocations.Ftp, RemoteOperations.Upload, SolneriaFileCategories.RptVwr))
        ' For AzCloud, downloads go to a folder chosen by category, and uploads go to "upload".
        Assert.Equal("download", ServerOptions.GetRemoteFolderpath(RemoteLocations.AzCloud, RemoteOperations.Download, SolneriaFileCategories.Expay))
        Assert.Equal("RptVwr", ServerOptions.GetRemoteFolderpath(RemoteLocations.AzCloud, RemoteOperations.Download, SolneriaFileCategories.RptVwr))
        Assert.Equal("upload", ServerOptions.GetRemoteFolderpath(RemoteLocations.AzCloud, RemoteOperations.Upload, SolneriaFileCategories.RptVwr))
        ' 0 is no defined member of these enums; each bad argument raises its own message, and an
        ' unknown location also fails in GetRemoteFilesWorker.
        Assert.Contains("pv_SolneriaFileCategory is invalid.", Assert.ThrowsAny(Of Exception)(Function() ServerOptions.GetRemoteFolderpath(RemoteLocations.AzCloud, RemoteOperations.Download, CType(0, SolneriaFileCategories))).Message)
        Assert.Contains("pv_RemoteOperation is invalid.", Assert.ThrowsAny(Of Exception)(Function() ServerOptions.GetRemoteFolderpath(RemoteLocations.AzCloud, CType(0, RemoteOperations), SolneriaFileCategories.Expay)).Message)
        Assert.Contains("Cannot determine remote folderpath", Assert.ThrowsAny(Of Exception)(Function() ServerOptions.GetRemoteFolderpath(CType(0, RemoteLocations), RemoteOperations.Upload, SolneriaFileCategories.Expay)).Message)
        Assert.Contains("Cannot get worker", Assert.ThrowsAny(Of Exception)(Function() ServerOptions.GetRemoteFilesWorker(CType(0, RemoteLocations))).Message)
    End Sub

    <Fact>
    Public Sub L14_TransmissionFileListAndLast()
        Dim lv_Dir As String = NewTempDir()
        Try
            ' An empty folder has no transmission, giving Nothing.
            Assert.Null(ServerOptions.GetExpayLastTransmissionExpayFileInfo(lv_Dir, "C1"))
            ' The names cover valid zips, a non-numeric id, the database, another client whose id
            ' starts with C1, and a client id holding a dash.
            For Each lv_Name As String In {"C1-Expay-5.zip", "C1-Expay-12.zip", "C1-Expay-9.zip", "C1-Expay-old.zip", "C1-Expay.mdb", "C12-Expay-99.zip", "AB-1-Expay-3.zip"}
                File.WriteAllText(Path.Combine(lv_Dir, lv_Name), lv_Name)
            Next
            Dim lv_List As List(Of ExpayFileInfo) = ServerOptions.GetExpayTransmissionFileList(lv_Dir, "C1")
            ' Only the three numeric C1 zips match; the ids are sorted as strings here, so "12"
            ' comes first.
            Assert.Equal({"12", "5", "9"}, lv_List.Select(Function(e) e.TransmissionId).OrderBy(Function(s) s))
            Dim lv_Last As ExpayFileInfo = ServerOptions.GetExpayLastTransmissionExpayFileInfo(lv_Dir, "C1")
            ' The last one is picked by number: 12 beats 9, though as text "9" would sort after
            ' "12".
            Assert.Equal("C1-Expay-12.zip", lv_Last.Filename)
            Assert.Equal(Path.Combine(lv_Dir, "C1-Expay-12.zip"), lv_Last.Filepath)
            Dim lv_Dash As ExpayFileInfo = ServerOptions.GetExpayLastTransmissionExpayFileInfo(lv_Dir, "AB-1")
            ' The dash inside AB-1 stays part of the client id: id AB-1, transmission 3, and the
            ' name without ".zip".
            Assert.Equal({"AB-1", "3", "AB-1-Expay-3"}, {lv_Dash.ClientId, lv_Dash.TransmissionId, lv_Dash.FilenameBase})
            ' A missing folder raises an exception rather than giving an empty list.
            Assert.ThrowsAny(Of Exception)(Function() ServerOptions.GetExpayTransmissionFileList(Path.Combine(lv_Dir, "missing"), "C1"))
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L14_ExpayFileInfo_ReadsNames()
        Dim lv_Db As New ExpayFileInfo(Path.Combine("x", "AB-1-Expay.solneria"))
        ' ".solneria" and upper-case ".MDB" count as database files; an empty transmission id or a
        ' ".txt" name gives Unknown.
        Assert.Equal({ExpayFileTypes.ExpayDb, ExpayFileTypes.ExpayDb, ExpayFileTypes.Unknown, ExpayFileTypes.Unknown},
                     {lv_Db.ExpayFileType, New ExpayFileInfo("C1-EXPAY.MDB").ExpayFileType, New ExpayFileInfo("C1-Expay-.zip").ExpayFileType, New ExpayFileInfo("C1-Expay.txt").ExpayFileType})
        ' A database name has no transmission id, so that part is empty.
        Assert.Equal({"AB-1", ""}, {lv_Db.ClientId, lv_Db.TransmissionId})
        ' Passing "*" as the transmission id builds a search pattern for all zips of a client.
        Assert.Equal("C1-Expay-*.zip", ExpayFileInfo.GetExpayFilename(ExpayFileTypes.Expay, "C1", "", "*", RptVwrXmlFileTypes.None))
        Assert.Equal("C1-Expay.mdb", ExpayFileInfo.GetExpayFilename(ExpayFileTypes.ExpayDb, "C1", "", "", RptVwrXmlFileTypes.None))
    End Sub

    ''' <summary>
    ''' L11, L12 and UnzipExpayFile are not run (hidden values); these are the parts they hand on to.
    ''' </summary>
    <Fact>
    Public Sub L11_L12_L14_FollowJobs_RunnableParts()
        Dim lv_Dir As String = NewTempDir()
        Try
            Dim lv_Attach As String = Path.Combine(lv_Dir, "a.txt")
            File.WriteAllText(lv_Attach, "a")
            ' The recipient list is split on ";" and blank entries are dropped, leaving two
            ' addresses.
            Using lv_Msg As Net.Mail.MailMessage = Solneria.SmtpLib.CSmtpMail.CreatMailMsg("s", "b", "from@mail.example", "a@mail.example; ;b@mail.example", False, {lv_Attach})
                Assert.Equal({"a@mail.example", "b@mail.example"}, lv_Msg.To.Select(Function(a) a.Address))
                Assert.Equal(1, lv_Msg.Attachments.Count)
            End Using
            ' With the last argument True the connection string carries the file, the database
            ' password and the shared open mode.
            Assert.Contains("Data Source=x.mdb;Jet OLEDB:Database Password=pw;Mode=Share Deny None", Solneria.DbLib.MyConnection.GetConnStrOledbMSAccessMdb("x.mdb", "pw", True))
            Dim lv_Zip As String = Path.Combine(lv_Dir, "C1-Expay-4.zip")
            ' A password-protected zip made with Ionic.Zip checks that CXcZip.UnZip opens it with
            ' the same password.
            Using lv_New As New Ionic.Zip.ZipFile
                lv_New.Password = "test pw"
                lv_New.AddEntry("C1-Expay.mdb", "db bytes")
                lv_New.Save(lv_Zip)
            End Using
            Dim lv_Out As String = Path.Combine(lv_Dir, "out")
            Solneria.XcZipLib.CXcZip.UnZip(lv_Zip, lv_Out, "", "test pw")
            ' The expected file name comes from the zip's client id: C1-Expay-4.zip gives C1, so
            ' C1-Expay.mdb.
            Assert.Equal("db bytes", File.ReadAllText(Path.Combine(lv_Out, ExpayFileInfo.GetExpayFilename(ExpayFileTypes.ExpayDb, New ExpayFileInfo(lv_Zip).ClientId, "", "", RptVwrXmlFileTypes.None))))
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L16_AzCloudMembersAndWorker()
        Assert.Equal("UseDevelopmentStorage=true", ServerOptions.GetAzCloudConnStringSolneria())
        Dim lv_Parms As RemoteFilesWorkerParmsAzCloud = ServerOptions.GetRemoteFilesWorkerParmsAzCloud()
        Assert.Equal({"UseDevelopmentStorage=true", "expay-db"}, {lv_Parms.ConnString, lv_Parms.ContainerName})
        ' The container returned carries the name passed in.
        Assert.Equal(ServerOptions.AzCloudContainerFromClient, ServerOptions.GetAzCloudContainerExpay(ServerOptions.AzCloudContainerFromClient).ContainerName)
        Dim lv_Container As AzCloudContainer = ServerOptions.GetAzCloudClientSolneria().GetContainer(ServerOptions.AzCloudContainerExpayDb)
        ' The container must exist before the worker can upload into it.
        lv_Container.CreateIfNotExists()
        Dim lv_Dir As String = NewTempDir()
        Dim lv_Name As String = "upload\" & Guid.NewGuid.ToString("N")
        Try
            Dim lv_File As String = Path.Combine(lv_Dir, "w.txt")
            File.WriteAllText(lv_File, "worker")
            Dim lv_Worker As IRemoteFilesWorker = ServerOptions.GetRemoteFilesWorker(RemoteLocations.AzCloud)
            lv_Worker.Upload(lv_File, lv_Name & ".tmp")
            ' The worker stores the name with "/" in place of "\", which is how the container sees
            ' it.
            Assert.True(CBool(lv_Container.FileExists(lv_Name.Replace("\", "/") & ".tmp")))
            ' Rename leaves only the new name, checked through the worker.
            lv_Worker.Rename(lv_Name & ".tmp", lv_Name & ".txt")
            Assert.Equal({False, True}, {lv_Worker.FileExists(lv_Name & ".tmp"), lv_Worker.FileExists(lv_Name & ".txt")})
            lv_Worker.Delete(lv_Name & ".txt")
            Assert.False(lv_Worker.FileExists(lv_Name & ".txt"))
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L16_SendRemoteFileToClientToDownload_LeavesZipUnderDownload()
        Dim lv_Container As AzCloudContainer = ServerOptions.GetAzCloudClientSolneria().GetContainer(ServerOptions.AzCloudContainerExpayDb)
        lv_Container.CreateIfNotExists()
        Dim lv_Dir As String = NewTempDir()
        ' A GUID base keeps this test's blobs apart; the -Expay-7 ending gives the name the shape
        ' of a transmission file.
        Dim lv_Base As String = "T" & Guid.NewGuid.ToString("N") & "-Expay-7"
        Dim lv_Messages As New List(Of String)
        Try
            Dim lv_File As String = Path.Combine(lv_Dir, lv_Base & ".zip")
            File.WriteAllText(lv_File, "zip bytes")
            ' With False the file ends under download as .zip with no .tmp left, and the last
            ' message is "Upload succeeded.".
            ServerOptions.SendRemoteFileToClientToDownload(RemoteLocations.AzCloud, SolneriaFileCategories.Expay, lv_File, False, Sub(m) lv_Messages.Add(m))
            Assert.Equal({True, False}, {CBool(lv_Container.FileExists($"download/{lv_Base}.zip")), CBool(lv_Container.FileExists($"download/{lv_Base}.tmp"))})
            Assert.Equal("Upload succeeded.", lv_Messages.Last)
            lv_Container.DownloadFile($"download/{lv_Base}.zip", Path.Combine(lv_Dir, "back.zip"))
            Assert.Equal("zip bytes", File.ReadAllText(Path.Combine(lv_Dir, "back.zip")))
            ' With True the same call leaves a .tmp blob and no .zip.
            ServerOptions.SendRemoteFileToClientToDownload(RemoteLocations.AzCloud, SolneriaFileCategories.Expay, lv_File, True, Sub(m) lv_Messages.Add(m))
            Assert.Equal({False, True}, {CBool(lv_Container.FileExists($"download/{lv_Base}.zip")), CBool(lv_Container.FileExists($"download/{lv_Base}.tmp"))})
        Finally
            ' Both names are removed if present, whichever way the test ended.
            For Each lv_Blob As String In {$"download/{lv_Base}.zip", $"download/{lv_Base}.tmp"}
                If CBool(lv_Container.FileExists(lv_Blob)) Then lv_Container.DeleteFile(lv_Blob)
            Next
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L18_PromptForFilepathExpayMdb_OpenAndCancel()
        Dim lv_Dir As String = NewTempDir()
        Dim lv_Seen As New List(Of String)
        ' Clicks the dialog's Open button, accepting the preselected file name.
        Dim lv_Open As Action(Of Form) = Sub(f) f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
        Try
            File.WriteAllText(Path.Combine(lv_Dir, "C1-Expay.mdb"), "db")
            File.WriteAllText(Path.Combine(lv_Dir, "C1-Expay-3.zip"), "zip")
            Dim lv_Msg As String = Nothing
            Dim lv_Efi As ExpayFileInfo
            Using lv_Timer As System.Windows.Forms.Timer = OnModal(lv_Seen, lv_Open)
                ' lv_Msg is passed by reference and set to the outcome.
                lv_Efi = ServerOptions.PromptForFilepathExpayMdb(lv_Dir, "C1-Expay.mdb", lv_Msg)
            End Using
            Assert.Contains("Please choose an Expressopay database...", lv_Seen)
            Assert.Equal({"C1", Path.Combine(lv_Dir, "C1-Expay.mdb")}, {lv_Efi.ClientId, lv_Efi.Filepath})
            ' On success the chosen path and the client id read from its name come back, and the
            ' message repeats both.
            Assert.Equal($"ClientId: C1, Filepath chosen: {lv_Efi.Filepath}", lv_Msg)
            Using lv_Timer As System.Windows.Forms.Timer = OnModal(lv_Seen, lv_Open)
                ' A zip is not a database file, so Nothing comes back with a message saying so.
                Assert.Null(ServerOptions.PromptForFilepathExpayMdb(lv_Dir, "C1-Expay-3.zip", lv_Msg))
            End Using
            Assert.Equal("The file chosen is not a valid Expressopay database file.", lv_Msg)
            Using lv_Timer As System.Windows.Forms.Timer = OnModal(lv_Seen)
                ' With no action passed, the dialog ends unanswered and the call reports a cancel.
                Assert.Null(ServerOptions.PromptForFilepathExpayMdb(lv_Dir, "C1-Expay.mdb", lv_Msg))
            End Using
            Assert.Equal("User pressed cancel.", lv_Msg)
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub

    <Fact>
    Public Sub L19_SendOutlookEmail_ThroughStandIn()
        Dim lv_Dir As String = NewTempDir()
        Dim lv_Sent As String = Path.Combine(Path.GetTempPath(), "OutlookStandIn", "Sent")
        Directory.CreateDirectory(lv_Sent)
        ' Files already in Sent are noted so only the mails written by this test are checked.
        Dim lv_Before() As String = Directory.GetFiles(lv_Sent)
        Try
            Dim lv_Attach As String = Path.Combine(lv_Dir, "report.pdf")
            File.WriteAllText(lv_Attach, "pdf")
            ' The last argument False sends the body as plain text.
            ServerOptions.SendOutlookEmail(New Outlook.Application, "Run report", "All done.", "from@mail.example", "a@mail.example;b@mail.example", lv_Attach, False)
            Dim lv_New As String = Directory.GetFiles(lv_Sent).Except(lv_Before).Single
            ' Each mail is written as header lines, a blank line and then the body.
            Assert.Equal({"From: from@mail.example", "To: a@mail.example;b@mail.example", "Subject: Run report", "BodyFormat: olFormatPlain", "Attachment: " & lv_Attach, "", "All done."}, File.ReadAllLines(lv_New))
            File.Delete(lv_New)
            ' By default the body is HTML and goes out as HTML.
            ServerOptions.SendOutlookEmail(New Outlook.Application, "Run report", "<b>All done.</b>", "from@mail.example", "a@mail.example")
            lv_New = Directory.GetFiles(lv_Sent).Except(lv_Before).Single
            Assert.Equal({"BodyFormat: olFormatHTML", "<b>All done.</b>"}, File.ReadAllLines(lv_New).Where(Function(l) l.Contains("Format") Or l.Contains("<b>")))
            File.Delete(lv_New)
            ' A missing attachment and a trailing ";" in the recipients each raise an exception.
            Assert.ThrowsAny(Of Exception)(Sub() ServerOptions.SendOutlookEmail(New Outlook.Application, "s", "b", "f", "a@mail.example", Path.Combine(lv_Dir, "missing.pdf")))
            Assert.ThrowsAny(Of Exception)(Sub() ServerOptions.SendOutlookEmail(New Outlook.Application, "s", "b", "f", "a@mail.example;"))
            ' Neither failed call left a mail in Sent.
            Assert.Empty(Directory.GetFiles(lv_Sent).Except(lv_Before))
        Finally
            DeleteDir(lv_Dir)
        End Try
    End Sub
End Class
