Imports Ionic.Zip
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Module RLCloudAPILib
    ''' <summary>
    ''' Runs one update check and shows each step as a row in the caller's grid. It writes default
    ''' registry values, then picks the current or beta blob root from the beta client manifest. It
    ''' compares installed file versions with the app manifest. If anything differs and the user
    ''' agrees, it downloads, unzips and starts the installer. The Result property holds the outcome
    ''' text once RunCheckForUpdates returns.
    ''' </summary>
    Public Class CheckForUpdates
        ''' <summary>
        ''' Holds the three fixed outcome strings that RunCheckForUpdates stores in m_Result; each
        ''' property just returns a literal, so an instance is needed only to read them.
        ''' </summary>
        Public Class clsCheckForUpdateResults
            Public ReadOnly Property Result_Success() As String
                Get
                    Return "Success"
                End Get
            End Property
            Public ReadOnly Property Result_Cancelled() As String
                Get
                    Return "Cancelled"
                End Get
            End Property
            Public ReadOnly Property Result_Error() As String
                Get
                    Return "Error"
                End Get
            End Property

        End Class
        '----------------------------------------------
        Private myRLCloudLibAPI As New RLCloudAPILib.RLCloudAPILib_AppendBlob
        ''' <summary>
        ''' Status window built by InitForm_Msg; it is shown only when an update is pending and is
        ''' closed after the user's choice or after the download.
        ''' </summary>
        Private m_FormMsg As New System.Windows.Forms.Form
        ''' <summary>
        ''' Status icons passed to FormatDGV; each stays Nothing when its bmp file is absent from
        ''' the control panel folder or when the constructor gets no table.
        ''' </summary>
        Private m_bmpStatus_Blank As System.Drawing.Bitmap = Nothing
        Private m_bmpStatus_Success As System.Drawing.Bitmap = Nothing
        Private m_bmpStatus_Failure As System.Drawing.Bitmap = Nothing
        Private m_bmpStatus_Warning As System.Drawing.Bitmap = Nothing
        ''' <summary>
        ''' Fixed install layout: the zip is downloaded to m_ZIPRLINSTALLER and extracted into
        ''' m_UNZIPRLINSTALLER. The installer is then expected at m_PGMRLINSTALLER. Everything under
        ''' m_PGMROOT has its attributes reset before deletion and after extraction.
        ''' </summary>
        Private Const m_PGMROOT As String = "C:\RLINSTALL"
        Private Const m_UNZIPRLINSTALLER As String = "C:\RLINSTALL\RLInstaller"
        Private Const m_ZIPRLINSTALLER As String = "C:\RLINSTALL\RLInstaller.zip"
        Private Const m_PGMRLINSTALLER As String = "C:\RLINSTALL\RLInstaller\RLInstaller.exe"
        ''' <summary>
        ''' Local folder that receives both manifest downloads and holds the icon and status
        ''' bitmaps.
        ''' </summary>
        Private Const m_PGMRLCONTROLPANEL As String = "C:\RLINSTALL\RLControlPanel"
        Private m_FormMsg_lblStatus As New System.Windows.Forms.Label
        ''' <summary>
        ''' Grid and table supplied by the caller; FormatDGV adds rows to the table and refreshes
        ''' the grid, but only while the grid has an AppVersion column.
        ''' </summary>
        Private m_dgv As DataGridView
        Private m_dt As DataTable
        ''' <summary>
        ''' Used only to read the outcome strings into m_Result.
        ''' </summary>
        Private m_myCheckForUpdateResults As New clsCheckForUpdateResults ' Scope is module level to include
        ''' <summary>
        ''' Stays "" when no install was offered; otherwise it becomes Success, Cancelled, Error, or
        ''' "Error " followed by an exception message.
        ''' </summary>
        Private m_Result As String = ""
        '-----------------------------------------------------------------------------------------------------
        'Running Class
        Public Sub New(pv_dgv As DataGridView, pv_dt As DataTable)
            m_dgv = pv_dgv
            m_dt = pv_dt
            ' Without a table no bitmap file is opened, but the message form below is still built.
            If Not IsNothing(m_dt) Then
                If System.IO.File.Exists("C:\RLINSTALL\RLControlPanel\blank.bmp") _
                AndAlso IsNothing(m_bmpStatus_Blank) Then _
                m_bmpStatus_Blank = Bitmap.FromFile("C:\RLINSTALL\RLControlPanel\blank.bmp")

                If System.IO.File.Exists("C:\RLINSTALL\RLControlPanel\warning.bmp") _
                AndAlso IsNothing(m_bmpStatus_Warning) Then _
                m_bmpStatus_Warning = Bitmap.FromFile("C:\RLINSTALL\RLControlPanel\warning.bmp")

                If System.IO.File.Exists("C:\RLINSTALL\RLControlPanel\check.bmp") _
                AndAlso IsNothing(m_bmpStatus_Success) Then _
                m_bmpStatus_Success = Bitmap.FromFile("C:\RLINSTALL\RLControlPanel\check.bmp")

                If System.IO.File.Exists("C:\RLINSTALL\RLControlPanel\cancel.bmp") _
                AndAlso IsNothing(m_bmpStatus_Failure) Then _
                m_bmpStatus_Failure = Bitmap.FromFile("C:\RLINSTALL\RLControlPanel\cancel.bmp")
            End If
            ' The form is built once per instance, before any run, so RunCheckForUpdates can show
            ' it without further setup.
            InitForm_Msg()

        End Sub
        ''' <summary>
        ''' Sizes the form to the primary screen less 600 pixels each way and adds one status label.
        ''' For example, a 1920x1080 screen gives a 1320x480 form. RunCheckForUpdates later finds
        ''' the label by its Name.
        ''' </summary>
        Friend Sub InitForm_Msg()
            'Get screen resolution
            Dim myWidth As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
            Dim myHeight As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height


            Me.m_FormMsg.Width = myWidth - 600
            Me.m_FormMsg.Height = myHeight - 600
            Me.m_FormMsg.Name = "clsFrmRLControlPanel"
            Me.m_FormMsg.Text = "Northwind Systems, Inc. Control Panel (Version: " & System.Windows.Forms.Application.ProductVersion & ")"
            Me.m_FormMsg.StartPosition = FormStartPosition.CenterScreen
            Me.m_FormMsg.KeyPreview = True

            If System.IO.File.Exists("C:\RLINSTALL\RLControlPanel\RLControlPanel.ico") Then Me.m_FormMsg.Icon = New System.Drawing.Icon("C:\RLINSTALL\RLControlPanel\RLControlPanel.ico")

            Me.m_FormMsg.Controls.Add(m_FormMsg_lblStatus)
            With m_FormMsg_lblStatus
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
                .Font = New System.Drawing.Font("Lucida Sans Typewriter", 10, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
                ' The label width follows the form width, e.g. 1320 - 450 = 870; the four anchors
                ' then stretch it as the form is resized.
                .Size = New System.Drawing.Size(Me.m_FormMsg.Width - 450, 30)
                .Text = "Status "
                .Location = New System.Drawing.Point(25, 25)
                ' This Name is the key that RunCheckForUpdates passes to Controls.Item, so
                ' renaming it breaks those lookups.
                .Name = "m_FormMsg_lblStatus"
            End With
        End Sub
        '-----------------------------------------------------------------------------------------------------
        'Subs

        Public Function RunCheckForUpdates(pv_Caller As String _
                                            , pv_ShowAllAppsCurrentMsg As Boolean _
                                            ) As Boolean
            ' Ends True only when the user accepts and both download and unzip succeed; all apps
            ' current, a cancel, or an exception leave it False.
            Dim rtnVal As Boolean = False

            Try
                ' The folder must exist before its path is stored as the default DB path and
                ' before database files are listed in it.
                If System.IO.Directory.Exists("c:\RLDATA") = False Then System.IO.Directory.CreateDirectory("c:\RLDATA")

                ' These calls only create values: an existing value is left as is, so a DB
                ' Path_Current already stored wins over the default.
                HandleExpressopayRegistry("DB Path", "c:\RLDATA", True)
                HandleExpressopayRegistry("DB Path_Current", "c:\RLDATA", True)
                HandleExpressopayRegistry("ClientId", "", True)

                'Clear out columns appversion and app file date
                If m_dgv.Columns.Contains("AppVersion") Then
                    m_dgv.Columns("AppVersion").Visible = False
                    m_dgv.Columns("AppFileDate").Visible = False
                    If m_dt.Rows.Count > 0 Then m_dt.Rows.Clear()
                End If

                '--------------------------------------------
                Dim myRegValueKey As Object = Db_ExpayRegistry("GetSetting", "DB Path_Current", "")
                ' Default blob root; it switches to the beta root only when a local client
                ' database matches a beta manifest entry.
                Dim myAppendBlobRoot As String = "CurrentAppVersion"
                Dim myManifestClients As New List(Of List(Of String))
                Dim myManifestClients_msg As String = ""

                '-------------------------------------------------------------------------------------------------------

                myManifestClients = HandleCheckForUpdates_GetBetaAppClientManifest(m_dgv, m_dt)
                myManifestClients_msg = HandleCheckForUpdates_GetValidClientIds(myManifestClients, myRegValueKey.ToString, m_dgv, m_dt) ' Enabled clients

                ' A non-empty comma list such as "C100, C200" means at least one local client is
                ' in the beta manifest.
                If Trim(myManifestClients_msg) <> "" Then
                    MessageBox.Show("Client is selected for beta app install", "Beta App Install", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    myAppendBlobRoot = "BetaAppVersion"
                    HandleCheckForUpdates_ReportBetaAppClientManifest(myAppendBlobRoot, myManifestClients_msg, myRegValueKey.ToString, m_dgv, m_dt)
                End If
                '-------------------------------------------------------------------------------------------------------
                Dim myUserResponse As Boolean = False

                ' HandleGetInstalledAppInfo_Click returns True only when no row reports Error or
                ' Warning, so False here means an update is needed.
                If Not HandleGetInstalledAppInfo_Click(m_dgv, m_dt, myAppendBlobRoot) Then
                    m_dgv.Show()
                    With Me.m_FormMsg
                        .Show()
                        .Controls.Item("m_FormMsg_lblStatus").Text = "Ready to Install Updates"

                        ' Only OK continues to the download; Cancel records Cancelled and leaves
                        ' the return value False.
                        If MessageBox.Show("Ready to Install Updates", "Install Updates", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.OK Then
                            myUserResponse = True
                            .Controls.Item("m_FormMsg_lblStatus").Text = "Downloading Installer"
                        Else
                            .Controls.Item("m_FormMsg_lblStatus").Text = "Update Cancelled by User"
                            MessageBox.Show("Update Cancelled by User", "Install Updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            m_Result = m_myCheckForUpdateResults.Result_Cancelled
                        End If
                        ' Repaints the label text before the download, which runs on this same
                        ' thread.
                        .Refresh()
                    End With
                    ' Set to the user's answer here, then replaced by the download result when the
                    ' user accepted.
                    rtnVal = myUserResponse
                    If myUserResponse Then
                        rtnVal = HandleCheckForUpdates_DownloadInstaller(myAppendBlobRoot, m_dgv, m_dt)
                        ' The form closes before the installer starts, whether or not the download
                        ' and unzip worked.
                        m_FormMsg.Close()
                        'A failed download or unzip runs no installer
                        If rtnVal Then
                            HandleCheckForUpdates_RunInstaller(pv_Caller, m_dgv, m_dt)
                            m_Result = m_myCheckForUpdateResults.Result_Success
                        Else
                            m_Result = m_myCheckForUpdateResults.Result_Error
                        End If

                    Else
                        m_FormMsg.Close()
                    End If

                Else
                    ' The caller chooses whether the up-to-date case is announced; either way
                    ' m_Result stays "".
                    If pv_ShowAllAppsCurrentMsg Then MessageBox.Show("All Apps are Current", "Install Updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                ' The exception text is appended after "Error ", e.g. "Error Access denied", so
                ' this case is not equal to Result_Error itself.
                m_Result = m_myCheckForUpdateResults.Result_Error & " " & ex.Message
                MessageBox.Show(ex.Message)
            End Try
            Return rtnVal
        End Function
        ''' <summary>
        ''' Downloads the beta client manifest into the control panel folder and parses it into rows
        ''' of comma-separated fields. Lines with fewer than two fields are dropped. An empty list
        ''' comes back when the download fails or the file is absent.
        ''' </summary>
        Function HandleCheckForUpdates_GetBetaAppClientManifest(pv_dgv As DataGridView, pv_dt As DataTable) As List(Of List(Of String))
            Dim lstRetValText As List(Of List(Of String))
            Dim lstRetVal As New List(Of List(Of String))

            Dim lstTextToSend As New List(Of String)
            Dim myFolder As String = m_PGMRLCONTROLPANEL
            Dim myFile As String = "RLAppClientManifest.txt"
            Dim myFolderAndFile As String = myFolder & "\" & myFile

            lstTextToSend.Clear()
            lstTextToSend.Add("Downloading beta app client manifest- " & myFolderAndFile)
            FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Blank, pv_dgv)
            Dim strMsg As String = ""
            ' CloudDownload signals failure only through returned text containing "Error"; an
            ' empty string means the blob was downloaded.
            strMsg = myRLCloudLibAPI.CloudDownload("BetaAppVersion\RLAppClientManifest.txt", myFolderAndFile)


            If strMsg.Contains("Error") Then
                lstTextToSend.Clear()
                lstTextToSend.Add("Error downloading beta app client manifest- " & myFolderAndFile)
                FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Failure, pv_dgv)
            Else
                lstTextToSend.Clear()
                lstTextToSend.Add("Beta app client manifest download successful- " & myFolderAndFile)
                FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Success, pv_dgv)
            End If
            '-------------------------------
            lstTextToSend.Clear()
            lstTextToSend.Add("Reading manifest")
            FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Blank, pv_dgv)

            Dim words As String()
            lstRetValText = New List(Of List(Of String))
            'A failed download leaves no manifest to read, even where an older one is on disk
            If Not strMsg.Contains("Error") AndAlso IO.File.Exists(myFolderAndFile) Then

                For Each readText As String In IO.File.ReadLines(myFolderAndFile)
                    ' Example: "C100,1" splits into two fields and is kept, while a blank line or
                    ' "C100" alone gives one field and is skipped.
                    words = readText.Split(",")
                    If words.Count > 1 Then lstRetValText.Add(words.ToList)
                Next
                ' The result is replaced only after a successful read, so every other path returns
                ' the empty list created above.
                lstRetVal = lstRetValText
            End If

            Return lstRetVal
        End Function
        ''' <summary>
        ''' Clears any earlier extraction, downloads RLInstaller.zip from the chosen root, extracts
        ''' it and resets file attributes. It returns False at the first failed download or unzip,
        ''' True otherwise.
        ''' </summary>
        Private Function HandleCheckForUpdates_DownloadInstaller(pv_AppendBlobRoot As String, pv_dgv As DataGridView, pv_dt As DataTable) As Boolean
            ' Every entry under the install root is set to Normal first, so read-only files do not
            ' block the recursive delete. A failure here is only shown and does not stop the
            ' download.
            If IO.Directory.Exists(m_UNZIPRLINSTALLER) Then
                Try
                    Dim directory As New IO.DirectoryInfo(m_PGMROOT)
                    For Each fsInfo In directory.EnumerateFileSystemInfos("*", IO.SearchOption.AllDirectories)
                        IO.File.SetAttributes(fsInfo.FullName, IO.FileAttributes.Normal)
                    Next fsInfo
                    IO.Directory.Delete(m_UNZIPRLINSTALLER, True)
                Catch ex As Exception
                    MessageBox.Show("Error deleting C:\RLINSTALL\RLInstaller " & ex.Message)
                End Try
            End If
            Dim lstTextToSend As New List(Of String)
            lstTextToSend.Clear()
            lstTextToSend.Add("Downloading " & pv_AppendBlobRoot & " installer- " & m_PGMRLINSTALLER)
            FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Blank, pv_dgv)

            '------------------------------------------------------------------------------------------
            'Launch download of RLInstaller.zip
            Dim strMsg As String = ""
            ' The blob name is root plus file, e.g. "BetaAppVersion\RLInstaller.zip"; it passes
            ' VerifyAppendBlobRoot because its folder part is a listed root.
            strMsg = myRLCloudLibAPI.CloudDownload(pv_AppendBlobRoot & "\RLInstaller.zip", m_ZIPRLINSTALLER)

            If strMsg.Contains("Error") Then
                lstTextToSend.Clear()
                lstTextToSend.Add("Error downloading " & pv_AppendBlobRoot & " installer- " & m_PGMRLINSTALLER)
                FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Failure, pv_dgv)
                Return False
            Else
                lstTextToSend.Clear()
                lstTextToSend.Add(pv_AppendBlobRoot & " Installer download successful- " & m_PGMRLINSTALLER)
                FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Success, pv_dgv)
            End If
            '------------------------------------------------------------------------------------------
            If Not UnZipDotNet(m_ZIPRLINSTALLER, m_UNZIPRLINSTALLER) Then
                lstTextToSend.Clear()
                lstTextToSend.Add("Error unzipping " & pv_AppendBlobRoot & " installer- " & m_ZIPRLINSTALLER)
                FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Failure, pv_dgv)
                Return False
            End If
            lstTextToSend.Clear()
            lstTextToSend.Add("Unzip successful- " & m_ZIPRLINSTALLER)
            FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Success, pv_dgv)
            '--------------------------------

            Dim myDirectory As New IO.DirectoryInfo(m_PGMROOT)
            ' Attributes are reset again after extraction, so the installer starts with every file
            ' under the root set to Normal.
            For Each fsInfo In myDirectory.EnumerateFileSystemInfos("*", IO.SearchOption.AllDirectories)
                IO.File.SetAttributes(fsInfo.FullName, IO.FileAttributes.Normal)
            Next fsInfo
            Return True
        End Function
        ''' <summary>
        ''' Downloads the app manifest for the given root into the control panel folder. The outcome
        ''' is reported only as a grid row. The caller then reads whatever manifest file is on disk.
        ''' </summary>
        Private Sub HandleCheckForUpdates_GetAppManifest(pv_AppendBlobRoot As String, pv_dgv As DataGridView, pv_dt As DataTable)
            Dim lstTextToSend As New List(Of String)
            Dim myFolder As String = m_PGMRLCONTROLPANEL
            Dim myFile As String = "RLAppManifest.txt"
            Dim myFolderAndFile As String = myFolder & "\" & myFile


            lstTextToSend.Clear()
            lstTextToSend.Add("Downloading " & pv_AppendBlobRoot & " app manifest- " & myFolderAndFile)
            FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Blank, pv_dgv)
            Dim strMsg As String = ""

            strMsg = myRLCloudLibAPI.CloudDownload(pv_AppendBlobRoot & "\RLAppManifest.txt", myFolderAndFile)

            If strMsg.Contains("Error") Then
                lstTextToSend.Clear()
                lstTextToSend.Add("Error downloading " & pv_AppendBlobRoot & " app manifest- " & myFolderAndFile)
                FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Failure, pv_dgv)
            Else
                lstTextToSend.Clear()
                lstTextToSend.Add(pv_AppendBlobRoot & " App manifest download successful- " & myFolderAndFile)
                FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Success, pv_dgv)
            End If
        End Sub
        ''' <summary>
        ''' Takes client ids from database file names in the given folder and keeps those that also
        ''' appear as the first field of a manifest row. Matches are joined with ", ". It returns ""
        ''' when no database file exists or nothing matches.
        ''' </summary>
        Function HandleCheckForUpdates_GetValidClientIds(pv_lstOfManifestClients As List(Of List(Of String)) _
                                                        , pv_strRegSetting As String _
                                                        , pv_dgv As DataGridView _
                                                        , pv_dt As DataTable _
                                                        ) As String
            Dim strRetVal As String = ""
            Dim lstTextToSend As New List(Of String)
            Dim strMsg As String = ""
            'Get a list of Expay database by client Id

            Dim myExpayDbFiles As New List(Of String)
            ' Only top-level files whose names end in "-expay.mdb" count.
            myExpayDbFiles = Directory.GetFiles(pv_strRegSetting.ToString, "*-expay.mdb", SearchOption.TopDirectoryOnly).ToList

            If myExpayDbFiles.Count > 0 Then 'found some expay databases
                Dim myExpayDbFileClientIds As String = "" ' An extract from myExpayDbFiles.  the clients codes which have expay databases
                Dim lstExpayDbClientIds As New List(Of String)
                Dim nPosStart As Integer = 0
                Dim nPosEnd As Integer = 0
                Dim strClientId As String = ""

                For Each strExpayDB In myExpayDbFiles
                    ' The id is the text between the last path separator and the last hyphen. For
                    ' example, "c:\RLDATA\C100-expay.mdb" gives start 10 and end 14, so the id is
                    ' "C100".
                    nPosStart = strExpayDB.LastIndexOfAny({"\"c, "/"c}) + 1
                    nPosEnd = strExpayDB.LastIndexOf("-")
                    strClientId = strExpayDB.Substring(nPosStart, nPosEnd - nPosStart)
                    lstExpayDbClientIds.Add(strClientId)
                    myExpayDbFileClientIds = myExpayDbFileClientIds & strClientId & ", "
                Next
                ' The file count above is at least one here, so there is always a trailing ", " to
                ' remove.
                myExpayDbFileClientIds = myExpayDbFileClientIds.Remove(myExpayDbFileClientIds.Length - 2, 2) 'Take off the last ", "
                strMsg = myExpayDbFiles.Count & " Database(s) located for client(s)- " & myExpayDbFileClientIds

                lstTextToSend.Clear()
                lstTextToSend.Add(strMsg)
                FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Success, pv_dgv)
                '-------------------------------------------------------------------------------------
                Dim myEnabledClientIds As String = "" 'list of clients to enhance install parms
                For Each lstRow In pv_lstOfManifestClients
                    ' The comparison is exact and case-sensitive against the first field, so a
                    ' manifest row starting "c100" does not match a file named "C100-expay.mdb".
                    If lstExpayDbClientIds.Contains(lstRow(0)) Then
                        myEnabledClientIds = myEnabledClientIds & lstRow(0) & ", "
                    End If
                Next
                ' The Trim test guards the removal, because with no matches the string is empty
                ' and removing two characters would fail.
                If Trim(myEnabledClientIds) <> "" Then myEnabledClientIds = myEnabledClientIds.Remove(myEnabledClientIds.Length - 2, 2) 'Take off the last ", "
                strRetVal = myEnabledClientIds
            End If

            Return strRetVal
        End Function
        ''' <summary>
        ''' Adds one success row naming the matched client ids, e.g. "Client Id- C100 found in beta
        ''' manifest".
        ''' </summary>
        Private Sub HandleCheckForUpdates_ReportBetaAppClientManifest(pv_strAppendBlobRoot As String _
                                                                     , pv_strManifestClients_msg As String _
                                                                     , pv_strRegSetting As String _
                                                                     , pv_dgv As DataGridView _
                                                                     , pv_dt As DataTable)
            Dim lstTextToSend As New List(Of String)
            Dim myMsg As String = ""

            myMsg = "Client Id- " & pv_strManifestClients_msg & " found in beta manifest"
            lstTextToSend.Clear()
            lstTextToSend.Add(myMsg)
            FormatDGV(pv_dt, lstTextToSend, m_bmpStatus_Success, pv_dgv)

        End Sub
        ''' <summary>
        ''' Downloads the app manifest, then for each manifest line adds an installed-info row, a
        ''' manifest comparison row and a spacer to the grid. It returns False if any row's text
        ''' contains Error or Warning.
        ''' </summary>
        Function HandleGetInstalledAppInfo_Click(pv_dgv As DataGridView _
                                                    , pv_dt As DataTable _
                                                    , pv_AppendBlobRoot As String _
                                                    ) As Boolean
            Dim rtnVal As Boolean = True 'Default
            'Get manifest
            HandleCheckForUpdates_GetAppManifest(pv_AppendBlobRoot, m_dgv, m_dt)

            ' The version columns are shown again now that the rows carry a version and a date.
            If pv_dgv.Columns.Contains("AppVersion") Then
                pv_dgv.Columns("AppVersion").Visible = True
                pv_dgv.Columns("AppFileDate").Visible = True
            End If
            '------------------------------------------------------------------------------------------------
            'Read manifest
            Dim myFile As String = ""
            Dim words As String()
            Dim lstManifest As New List(Of List(Of String))
            ' The file is read whenever it exists, independent of the download result reported
            ' above.
            myFile = "C:\RLINSTALL\RLControlPanel\RLAppManifest.txt"
            If IO.File.Exists(myFile) Then
                For Each readText As String In IO.File.ReadLines(myFile)
                    words = readText.Split(",")
                    ' Each kept line needs at least two fields: the installed file's path first,
                    ' then the expected version.
                    If words.Count > 1 Then lstManifest.Add(words.ToList)
                Next
            End If
            '----------------------------------------
            'Results returned from GetAppInfo and GetManifestInfo are compiled
            Dim myDisplayResults As New List(Of List(Of String))

            Dim lstHead As New List(Of String)
            lstHead.Add("                     Installed App Info")
            myDisplayResults.Add(lstHead)

            ' Each manifest line yields three rows, so n lines plus the header give 3n + 1 rows.
            For Each LineItem In lstManifest
                myDisplayResults.Add(GetAppInfo(LineItem))
                myDisplayResults.Add(GetManifestInfo(LineItem))
                Dim lstSpacer As New List(Of String)
                lstSpacer.Add("------------------------------------------------------------------")
                myDisplayResults.Add(lstSpacer)
            Next
            For Each lstRow In myDisplayResults
                ' Select Case True takes the first case whose test is True, so a row containing
                ' Error is never also treated as a manifest success.
                Select Case True
                    Case lstRow(0).Contains("Error")
                        FormatDGV(pv_dt, lstRow, m_bmpStatus_Failure, pv_dgv)
                        rtnVal = False
                    ' Warning rows come from GetManifestInfo when the versions differ, and they
                    ' also mark an update as needed.
                    Case lstRow(0).Contains("Warning")
                        FormatDGV(pv_dt, lstRow, m_bmpStatus_Warning, pv_dgv)
                        rtnVal = False
                    ' Matching manifest rows get the check icon; installed-info rows, the header
                    ' and spacers fall through to the blank icon.
                    Case lstRow(0).Contains("Manifest") And Not lstRow(0).Contains("Error")
                        FormatDGV(pv_dt, lstRow, m_bmpStatus_Success, pv_dgv)
                    Case Else
                        FormatDGV(pv_dt, lstRow, m_bmpStatus_Blank, pv_dgv)
                End Select
            Next
            Return rtnVal
        End Function
        ''' <summary>
        ''' Starts the extracted installer without waiting for it, passing four spaces as arguments.
        ''' If the exe is absent, it shows a message and adds a warning row instead.
        ''' </summary>
        Private Sub HandleCheckForUpdates_RunInstaller(pv_Caller As String, pv_dgv As DataGridView, pv_dt As DataTable)
            Dim myDetail As New List(Of String)
            Dim myWarning As String = ""

            If System.IO.File.Exists(m_PGMRLINSTALLER) Then
                Dim myStartInfo As New System.Diagnostics.ProcessStartInfo
                myStartInfo.FileName = m_PGMRLINSTALLER

                Dim arg As String = " "
                Dim arg2 As String = " "
                Dim arg3 As String = " "
                Dim arg4 As String = " "
                myStartInfo.Arguments = arg & arg2 & arg3 & arg4

                myStartInfo.UseShellExecute = False
                myStartInfo.WindowStyle = ProcessWindowStyle.Normal
                myStartInfo.ErrorDialog = True
                myStartInfo.CreateNoWindow = False

                ' Using disposes only the Process object; the installer keeps running after this
                ' method returns.
                Using myProcess As Process = System.Diagnostics.Process.Start(myStartInfo)
                    If pv_Caller = "RLControlPanel" Then
                        '"If you already have an Expay Plus program open, close it."
                    End If
                End Using
            Else
                myWarning = "Please download and extract RLInstaller.zip"
                MessageBox.Show(myWarning, "EVRIVEL Installer", MessageBoxButtons.OK, MessageBoxIcon.Information)
                myDetail.Clear()
                myDetail.Add(myWarning)
                FormatDGV(pv_dt, myDetail, m_bmpStatus_Warning, pv_dgv)
            End If
        End Sub

        'pv_strMessage: 0- message, 1 -optional- app file version 2- optional - file date (time)
        Public Sub FormatDGV(pv_dt As DataTable _
                                          , pv_strMessage As List(Of String) _
                                          , pv_Result As Bitmap _
                                          , pv_dgv As DataGridView)
            'Formats new row in DataGridView

            Try
                ' Rows are added only when the AppVersion column exists; otherwise the call adds
                ' nothing.
                If pv_dgv.Columns.Contains("AppVersion") Then  'Indicates that extra columns AppVersion and AppFileDate have been added
                    Dim dRow As DataRow = pv_dt.NewRow

                    dRow("Result") = pv_Result
                    ' pv_strMessage needs at least one entry; index 0 is the message text.
                    dRow("Message") = pv_strMessage(0)
                    dRow("AppVersion") = ""
                    dRow("AppFileDate") = ""
                    ' Entries 1 and 2 fill version and date, as in the three-entry lists from
                    ' GetAppInfo and GetManifestInfo.
                    If pv_strMessage.Count > 1 Then
                        dRow("AppVersion") = pv_strMessage(1)
                        dRow("AppFileDate") = pv_strMessage(2)
                    End If
                    pv_dt.Rows.Add(dRow)
                    pv_dgv.Refresh()
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.Message)
            End Try
        End Sub
        'pv_strZipFolderAndName: zip file in client code folder  - C:\Windows\expayproserver-dev.zip
        'pv_strDbDest: location of the unzipped mdb/accdb file  - C:\Windows\slpr_1380500_beta.accdb
        Private Function UnZipDotNet(pv_strZipFolderAndName As String _
                                     , pv_strDbDest As String _
                                     ) As Boolean

            Trace.WriteLine("Function- UnZipDotNet")

            ' Extracts every entry of the zip into the target folder. It returns True once at
            ' least one entry is extracted. It returns False for an archive with no entries or on
            ' any exception, which is also shown in a message box.
            Dim rtnVal As Boolean = False
            Try
                ' The Ionic.Zip ZipFile reads the archive, and Using releases the zip file once
                ' the loop ends.
                Using zip As ZipFile = New ZipFile(pv_strZipFolderAndName)
                    For Each ze As ZipEntry In zip

                        If ze.UsesEncryption Then
                            ze.Extract(pv_strDbDest)
                            rtnVal = True
                        Else
                            ze.Extract(pv_strDbDest)
                            rtnVal = True
                        End If

                    Next

                End Using
            Catch ex As Exception
                rtnVal = False
                MessageBox.Show("Error in DbDownload_UnZipDotNet " & ex.Message, "Unzip Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Return rtnVal

        End Function
        ''' <summary>
        ''' Uses the path in field 0 of a manifest row and returns the file name, its file version
        ''' and its last write date and time. On any error it returns the path with "Error-
        ''' Information not found" and two "None" entries, which the caller marks as a failure.
        ''' </summary>
        Public Function GetAppInfo(pv_strManifestInfo As List(Of String)) As List(Of String)
            Dim rtnVal As New List(Of String)
            Dim myInfo As FileVersionInfo
            '--------------------------------------

            Try
                'AppVersion and date of file are combined in FormatDGV
                myInfo = FileVersionInfo.GetVersionInfo(pv_strManifestInfo(0))
                ' Formatted with the current culture's short date and short time patterns, joined
                ' by a space.
                Dim myDate As Date = IO.File.GetLastWriteTime(pv_strManifestInfo(0)) 'date app was last modified rather than the current date displayed with my Now.ToShortDateString
                rtnVal.Add(myInfo.FileName)
                rtnVal.Add(myInfo.FileVersion)
                rtnVal.Add(myDate.ToShortDateString & " " & myDate.ToShortTimeString)
            Catch ex As Exception
                rtnVal.Add(pv_strManifestInfo(0) & " Error- Information not found")
                rtnVal.Add("None")
                rtnVal.Add("None")
            End Try
            Return rtnVal
        End Function
        ''' <summary>
        ''' Compares the installed FileVersion with field 1 after trimming both and returns a label,
        ''' the manifest version and "". A mismatch label starts with "Warning", which marks an
        ''' update as needed.
        ''' </summary>
        Public Function GetManifestInfo(pv_strManifestInfo As List(Of String)) As List(Of String)
            Dim rtnVal As New List(Of String) ' modified to add empty string " " last place for ingnored information field
            Dim myInfo As FileVersionInfo
            '
            '--------------------------------------

            Try
                'AppVersion and date of file are combined in FormatDGV
                myInfo = FileVersionInfo.GetVersionInfo(pv_strManifestInfo(0))

                If Trim(myInfo.FileVersion) <> Trim(pv_strManifestInfo(1)) Then
                    rtnVal.Add("Warning- Manifest version <> installed version       Manifest Info")
                Else
                    rtnVal.Add("                                                     Manifest Info")
                End If

                rtnVal.Add(pv_strManifestInfo(1))
                rtnVal.Add("")
            Catch ex As Exception
                rtnVal.Add(pv_strManifestInfo(0) & " Error- Information not found")
                rtnVal.Add("None")
                rtnVal.Add("None")
            End Try
            Return rtnVal ' Show manifest version, app version and date app was created

        End Function
        ''' <summary>
        ''' Reads or writes string values under a fixed subkey of HKEY_CURRENT_USER, creating the
        ''' subkey first if it is absent. GetSetting returns the stored value, or DBNull.Value when
        ''' the value is absent or unreadable. SaveSetting and CreateSetting return "".
        ''' </summary>
        Function Db_ExpayRegistry(pv_strFunction As String, pv_strValueKey As String, pv_strValue As String) As Object
            'pv_strFunction- SaveSetting, GetSetting, CreateSetting 

            Dim myValuekey As Object = ""
            Dim myKey As String = "Software\VB and VBA Program Settings\PCInput\General"

            Using xKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(myKey, False)
                If xKey Is Nothing Then
                    ' Creating the subkey here means the OpenSubKey calls below normally find it.
                    Dim xNewKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(myKey, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    xNewKey.Close()
                End If
            End Using


            '--------------------------------------------------------------------------------
            'SET SAVESETTING Section
            Select Case pv_strFunction
                ' SaveSetting only overwrites a value that already exists; a missing value is
                ' reported, not created.
                Case "SaveSetting"
                    ' Open an existing subkey. 
                    Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(myKey, True)
                        If key Is Nothing Then
                            ' Key doesn't exist
                            MessageBox.Show("Cannot find registry key" & myKey)
                        Else
                            Try
                                ' ... Save value.
                                Dim myReturnSetting As String = key.GetValue(pv_strValueKey)
                                If Not myReturnSetting Is Nothing Then
                                    key.SetValue(pv_strValueKey, pv_strValue, Microsoft.Win32.RegistryValueKind.String)
                                Else
                                    MessageBox.Show("Cannot find registry value key " & pv_strValueKey)
                                End If
                            Catch ex As Exception
                                MessageBox.Show(ex.Message & " - " & pv_strValueKey)
                            Finally
                                key.Close()
                            End Try
                        End If
                    End Using
                    '--------------------------------------------------------------------------------
                    'SET GETSETTING Section
                Case "GetSetting"
                    Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(myKey)
                        If key Is Nothing Then
                            ' Key doesn't exist
                            MessageBox.Show("Cannot find registry key" & myKey)
                        Else
                            Try
                                ' ... Read value.
                                myValuekey = key.GetValue(pv_strValueKey)

                            Catch ex As Exception
                                myValuekey = Nothing
                                MessageBox.Show(ex.Message & " - " & pv_strValueKey)
                            Finally
                                'When key is not available as string account is not defined Then return DBNull
                                If IsNothing(myValuekey) Then myValuekey = DBNull.Value
                                key.Close()
                            End Try
                        End If
                    End Using

                    '--------------------------------------------------------------------------------
                    'SET CREATESETTING Section-ADD THE NEW REGISTRY KEY
                Case "CreateSetting"
                    ' Open an existing subkey. 
                    Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(myKey, True)
                        If key Is Nothing Then
                            ' Key doesn't exist
                            MessageBox.Show("Cannot find registry key" & myKey)
                        Else
                            Try
                                ' ... Save value.
                                Dim myReturnSetting As String = key.GetValue(pv_strValueKey)
                                ' CreateSetting is the reverse rule: it writes only when the value
                                ' is absent and reports one that already exists.
                                If myReturnSetting Is Nothing Then
                                    key.SetValue(pv_strValueKey, pv_strValue, Microsoft.Win32.RegistryValueKind.String)
                                Else
                                    MessageBox.Show("Registry value key already exists " & pv_strValueKey)
                                End If
                            Catch ex As Exception
                                MessageBox.Show(ex.Message & " - " & pv_strValueKey)
                            Finally
                                key.Close()
                            End Try
                        End If
                    End Using
            End Select
            Return myValuekey
        End Function
        ''' <summary>
        ''' Writes a registry value when it is missing. An existing value is overwritten only when
        ''' pv_CreateOnly is False and kept when it is True.
        ''' </summary>
        Friend Sub HandleExpressopayRegistry(pv_RegKey As String, pv_RegValue As String, pv_CreateOnly As Boolean)
            Dim myRegValueKey As Object = Db_ExpayRegistry("GetSetting", pv_RegKey, "")
            ' DBNull from GetSetting marks a missing value; a stored empty string is not DBNull
            ' and counts as present.
            If IsDBNull(myRegValueKey) Then
                Db_ExpayRegistry("CreateSetting", pv_RegKey, pv_RegValue)
            Else
                If pv_CreateOnly = False Then
                    'pv_CreateOnly=true, only create if it does not exist else overwrite
                    Db_ExpayRegistry("SaveSetting", pv_RegKey, pv_RegValue)
                End If
            End If
        End Sub


        ''' <summary>
        ''' Outcome text of the last RunCheckForUpdates call on this instance.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Return m_Result
            End Get
        End Property

    End Class
End Module
