Imports solneria.AppLib
Imports solneria.AzCloudLib

Partial Public Module RLCloudAPILib
    '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
    '@@                                                                                                @@
    '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
    Public Class RLCloudAPILib_AppendBlob
        ''' <summary>
        ''' Allowed folder parts of blob names. VerifyAppendBlobRoot accepts a name only when its
        ''' folder portion equals one entry exactly. Nested roots such as those under AppLogs must
        ''' therefore be listed in full.
        ''' </summary>
        Private m_lstOfValidRootPaths As New List(Of String)
        ''' <summary>
        ''' Connection string and container are read once per instance from ServerOptions and reused
        ''' by every cloud call.
        ''' </summary>
        Private m_SOLNERIAServerOptions_ConnString As String = ""
        Private m_SOLNERIAServerOptions_Container As String = ""

        Public Sub New()

            m_SOLNERIAServerOptions_ConnString = ServerOptions.GetAzCloudConnStringSolneria()
            m_SOLNERIAServerOptions_Container = ServerOptions.AzCloudContainerFromClient

            m_lstOfValidRootPaths.Add("VerifyCloudConnectivity")
            m_lstOfValidRootPaths.Add("CurrentAppVersion")
            m_lstOfValidRootPaths.Add("BetaAppVersion")
            m_lstOfValidRootPaths.Add("ClientBackup")
            m_lstOfValidRootPaths.Add("AppLogs\ExpayPlus")
            m_lstOfValidRootPaths.Add("AppLogs\ExpayPlusTransmit")
            m_lstOfValidRootPaths.Add("AppLogs\ReportViewer")
            m_lstOfValidRootPaths.Add("AppLogs\ReportViewer_G2N0001")
            m_lstOfValidRootPaths.Add("AppLogs\ReportViewer_G2N0002")
            m_lstOfValidRootPaths.Add("AppLogs\ReportViewer_G2N0003")
            m_lstOfValidRootPaths.Add("AppLogs\RLInstaller")
            m_lstOfValidRootPaths.Add("AppLogs\Expay")
            m_lstOfValidRootPaths.Add("AppLogs\ControlPanel")

        End Sub

        ''' <summary>
        ''' Appends each string as its own append operation, creating the blob first if it is
        ''' absent. It returns "CloudAppend Successful", or text starting "Error in CloudAppend".
        ''' </summary>
        Public Function CloudAppend(pv_strAppendBlob As String, pv_lstOfAppendText As List(Of String)) As String
            Dim strRetMsg As String = ""
            '-----------------------------------------------------------------
            'Verify root of the append blob name
            Try

                ' The root check runs before any client is created, so a bad name never reaches
                ' the server.
                If VerifyAppendBlobRoot(pv_strAppendBlob) Then
                    ' Each call opens and disposes its own client, container and blob objects;
                    ' nothing is held open between calls.
                    Using azCloudClient As New AzCloudClient(m_SOLNERIAServerOptions_ConnString)
                        Using azContainer As AzCloudContainer = azCloudClient.GetContainer(m_SOLNERIAServerOptions_Container)
                            Using azCloudAppendBlob As AzCloudAppendBlob = azContainer.GetAppendBlob(pv_strAppendBlob)
                                If Not azCloudAppendBlob.ExistsOnServer Then azCloudAppendBlob.Create()
                                For Each myLogMsg In pv_lstOfAppendText
                                    azCloudAppendBlob.Append(myLogMsg)
                                Next
                                strRetMsg = "CloudAppend Successful"
                            End Using
                        End Using
                    End Using
                Else
                    strRetMsg = "Error in CloudAppend root name " & pv_strAppendBlob
                End If


            Catch ex As Exception
                strRetMsg = "Error in CloudAppend- " & ex.Message
            End Try
            Return strRetMsg
        End Function
        ''' <summary>
        ''' Downloads a blob to a local file. Success returns "". Every failure returns text
        ''' containing "Error", which callers test with Contains.
        ''' </summary>
        Public Function CloudDownload(pv_strAppendBlob As String, pv_LocalPathAndFile As String) As String
            Dim strRetMsg As String = ""
            Try

                If VerifyAppendBlobRoot(pv_strAppendBlob) Then
                    Using azCloudClient As New AzCloudClient(m_SOLNERIAServerOptions_ConnString)
                        Using azContainer As AzCloudContainer = azCloudClient.GetContainer(m_SOLNERIAServerOptions_Container)
                            Using azCloudAppendBlob As AzCloudAppendBlob = azContainer.GetAppendBlob(pv_strAppendBlob)
                                ' When the blob is absent, Download is not called, so any local
                                ' file of that name stays as it was.
                                If azCloudAppendBlob.ExistsOnServer Then azCloudAppendBlob.Download(pv_LocalPathAndFile) Else strRetMsg = "Error in CloudDownload blob does not exist- " & pv_strAppendBlob

                            End Using
                        End Using
                    End Using
                Else
                    strRetMsg = "Error in CloudDownload root name " & pv_strAppendBlob
                End If
            Catch ex As Exception
                strRetMsg = "Error in CloudDownload- " & ex.Message
            End Try
            Return strRetMsg
        End Function
        ''' <summary>
        ''' Uploads only when the blob does not exist yet; an existing blob is not overwritten, and
        ''' an error string is returned instead. Success returns "".
        ''' </summary>
        Public Function CloudUpload(pv_strAppendBlob As String, pv_LocalPathAndFile As String) As String
            Dim strRetMsg As String = ""
            Try

                If VerifyAppendBlobRoot(pv_strAppendBlob) Then
                    Using azCloudClient As New AzCloudClient(m_SOLNERIAServerOptions_ConnString)
                        Using azContainer As AzCloudContainer = azCloudClient.GetContainer(m_SOLNERIAServerOptions_Container)
                            Using azCloudAppendBlob As AzCloudAppendBlob = azContainer.GetAppendBlob(pv_strAppendBlob)
                                If Not azCloudAppendBlob.ExistsOnServer Then azCloudAppendBlob.Upload(pv_LocalPathAndFile) Else strRetMsg = "Error in CloudUpload blob already exists- " & pv_strAppendBlob

                            End Using
                        End Using
                    End Using
                Else
                    strRetMsg = "Error in CloudUpload root name " & pv_strAppendBlob
                End If
            Catch ex As Exception
                strRetMsg = "Error in CloudUpload- " & ex.Message
            End Try

            Return strRetMsg

        End Function
        ''' <summary>
        ''' Returns "Success" after a delete, "" when the blob does not exist, or an "Error" string
        ''' when the root is not listed or a call throws.
        ''' </summary>
        Public Function CloudDelete(pv_strAppendBlob As String) As String
            Dim strRetMsg As String = ""
            Try

                If VerifyAppendBlobRoot(pv_strAppendBlob) Then
                    Using azCloudClient As New AzCloudClient(m_SOLNERIAServerOptions_ConnString)
                        Using azContainer As AzCloudContainer = azCloudClient.GetContainer(m_SOLNERIAServerOptions_Container)
                            Using azCloudAppendBlob As AzCloudAppendBlob = azContainer.GetAppendBlob(pv_strAppendBlob)
                                If azCloudAppendBlob.ExistsOnServer Then
                                    azCloudAppendBlob.Delete()
                                    strRetMsg = "Success"
                                End If
                            End Using
                        End Using
                    End Using
                Else
                    strRetMsg = "Error in CloudDelete root name " & pv_strAppendBlob
                End If
            Catch ex As Exception
                strRetMsg = "Error in CloudDelete- " & ex.Message
            End Try
            Return strRetMsg
        End Function
        ''' <summary>
        ''' Unlike the other calls, this one does no root check and throws a new exception instead
        ''' of returning error text.
        ''' </summary>
        Public Function CloudAppendBlobExists(pv_strAppendBlob As String) As Boolean
            Dim rtnVal As Boolean = False
            Try

                Using azCloudClient As New AzCloudClient(m_SOLNERIAServerOptions_ConnString)
                    Using azContainer As AzCloudContainer = azCloudClient.GetContainer(m_SOLNERIAServerOptions_Container)
                        Using azCloudAppendBlob As AzCloudAppendBlob = azContainer.GetAppendBlob(pv_strAppendBlob)
                            If azCloudAppendBlob.ExistsOnServer Then
                                rtnVal = True
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Throw New System.Exception("Error in CloudAppendBlobExists-" & ex.Message)
            End Try
            Return rtnVal
        End Function
        ''' <summary>
        ''' First refuses when the target name already exists, then checks both roots and that the
        ''' source exists before renaming. It returns "Success" or an "Error" string.
        ''' </summary>
        Public Function CloudRename(pv_strAppendBlob As String, pv_strAppendBlob_RenameTo As String) As String
            Dim strRetMsg As String = ""

            Try
                'Check to see if "rename to" blob already exists 5/17/2021 added
                Using azCloudClient As New AzCloudClient(m_SOLNERIAServerOptions_ConnString)
                    Using azContainer As AzCloudContainer = azCloudClient.GetContainer(m_SOLNERIAServerOptions_Container)
                        Using azCloudAppendBlob As AzCloudAppendBlob = azContainer.GetAppendBlob(pv_strAppendBlob_RenameTo)
                            If azCloudAppendBlob.ExistsOnServer Then
                                strRetMsg = "Error in CloudRename blob already exists- " & pv_strAppendBlob_RenameTo
                                ' Returning inside the Using blocks still disposes the blob,
                                ' container and client.
                                Return strRetMsg
                            End If
                        End Using
                    End Using
                End Using
                ' And evaluates both checks; either failing gives the root-name error, whose text
                ' names only the source blob.
                If VerifyAppendBlobRoot(pv_strAppendBlob) And VerifyAppendBlobRoot(pv_strAppendBlob_RenameTo) Then
                    Using azCloudClient As New AzCloudClient(m_SOLNERIAServerOptions_ConnString)
                        Using azContainer As AzCloudContainer = azCloudClient.GetContainer(m_SOLNERIAServerOptions_Container)
                            Using azCloudAppendBlob As AzCloudAppendBlob = azContainer.GetAppendBlob(pv_strAppendBlob)
                                If azCloudAppendBlob.ExistsOnServer Then
                                    azCloudAppendBlob.Rename(pv_strAppendBlob_RenameTo)
                                    strRetMsg = "Success"
                                Else
                                    strRetMsg = "Error in CloudRename source blob does not exists- " & pv_strAppendBlob
                                End If

                            End Using
                        End Using
                    End Using
                Else
                    strRetMsg = "Error in CloudRename root name " & pv_strAppendBlob
                End If

            Catch ex As Exception
                strRetMsg = "Error in CloudRename- " & ex.Message
            End Try
            Return strRetMsg
        End Function

        ''' <summary>
        ''' Returns the blob size, 0 when the blob does not exist, and -99999 when any call throws,
        ''' so a failure can be told apart from an empty or absent blob. No root check is made.
        ''' </summary>
        Public Function CloudGetBlobSize(pv_strAppendBlob As String) As Int64

            Dim lngRetVal As Int64 = 0
            Try

                Using azCloudClient As New AzCloudClient(m_SOLNERIAServerOptions_ConnString)
                    Using azContainer As AzCloudContainer = azCloudClient.GetContainer(m_SOLNERIAServerOptions_Container)
                        Using azCloudAppendBlob As AzCloudAppendBlob = azContainer.GetAppendBlob(pv_strAppendBlob)
                            If azCloudAppendBlob.ExistsOnServer Then
                                lngRetVal = azCloudAppendBlob.BlockBlobInfo.Size
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                lngRetVal = -99999
            End Try
            Return lngRetVal
        End Function
        ''' <summary>
        ''' Takes the folder part of the name with forward slashes turned into backslashes. For
        ''' example, "CurrentAppVersion\RLInstaller.zip" gives "CurrentAppVersion" and is accepted.
        ''' A bare "RLInstaller.zip" or Nothing gives "" and is rejected.
        ''' </summary>
        Public Function VerifyAppendBlobRoot(pv_strAppendBlob As String) As Boolean
            Dim strAppendBlobRoot As String
            Dim rtnVal As Boolean = False

            strAppendBlobRoot = If(System.IO.Path.GetDirectoryName(pv_strAppendBlob), "").Replace("/", "\")
            'Scan the list of valid root paths
            If m_lstOfValidRootPaths.Contains(strAppendBlobRoot) Then
                rtnVal = True
            End If


            Return rtnVal
        End Function

        ''' <summary>
        ''' Returns the instance's own list, so changes made by a caller affect later root checks on
        ''' this instance.
        ''' </summary>
        Public ReadOnly Property lstOfValidRootPaths() As List(Of String)
            Get
                Return m_lstOfValidRootPaths
            End Get

        End Property

    End Class
    Public Class clsSupport
        Private m_App As String
        Public Sub New(pv_App As String)
            m_App = pv_App
        End Sub
        ''' <summary>
        ''' Opens the default mail handler with a mailto URI whose subject is the app name given to
        ''' the constructor. It returns False if starting it throws.
        ''' </summary>
        Public Function OpenEmail() As Boolean
            'Open default email client to support
            Dim rtnVal As Boolean = True
            Dim myDefaultEMail As String = "support@helpdesk.example"
            Dim myStrSubject As String = "?Subject=" & m_App
            Dim myStrBody As String = "&Body=Please describe the issue you would like assistance with"
            Dim myStartProcess As New System.Diagnostics.ProcessStartInfo

            Try

                myStartProcess.FileName = String.Format("mailto:{0}{1}{2}", myDefaultEMail, myStrSubject, myStrBody)

                ' Shell execution is what lets a mailto URI be handed to the registered mail
                ' program.
                myStartProcess.UseShellExecute = True
                myStartProcess.WindowStyle = ProcessWindowStyle.Normal
                myStartProcess.ErrorDialog = True
                myStartProcess.CreateNoWindow = False

                Using myProcess As Process = System.Diagnostics.Process.Start(myStartProcess)

                End Using
            Catch ex As Exception
                rtnVal = False
            End Try
            Return rtnVal
        End Function
    End Class
End Module
