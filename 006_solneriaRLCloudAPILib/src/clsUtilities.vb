Imports System.IO
Imports System.Windows.Forms

Partial Public Module RLCloudAPILib
    Public Class clsUtilities
        'Variables
        Private myRLCloudLibAPI As New RLCloudAPILib.RLCloudAPILib_AppendBlob

        'Functions
        Public Function GetEnableExpayPlusManifest(pv_strFolder As String) As List(Of List(Of String))
            ' Downloads a manifest from the CurrentAppVersion root into the given folder and
            ' parses it into comma-field rows, keeping lines with two or more fields. A failed
            ' download shows a message and returns an empty list.
            Dim lstRetVal As New List(Of List(Of String))
            Dim myFolderAndFile As String = pv_strFolder & "\" & "RLEnableExpayPlusManifest.txt"

            Dim strMsg As String = ""

            strMsg = myRLCloudLibAPI.CloudDownload("CurrentAppVersion\RLEnableExpayPlusManifest.txt", myFolderAndFile)

            If strMsg.Contains("Error") Then
                MessageBox.Show("Error downloading CurrentAppVersion\RLEnableExpayPlusManifest.txt")
                Return lstRetVal
            End If

            Dim words As String()
            Dim lstRetValText As New List(Of List(Of String))
            'Read database of clients eligible to run expay plus application
            If IO.File.Exists(myFolderAndFile) Then

                For Each readText As String In IO.File.ReadLines(myFolderAndFile)
                    words = readText.Split(",")
                    If words.Count > 1 Then lstRetValText.Add(words.ToList)
                Next
                lstRetVal = lstRetValText
            End If



            Return lstRetVal
        End Function
        ''' <summary>
        ''' Same id extraction and matching as the grid-reporting version in CheckForUpdates,
        ''' without writing rows; it returns matching ids joined by ", ", or "" when none match.
        ''' </summary>
        Public Function GetValidClientIds(pv_lstOfManifestClients As List(Of List(Of String)) _
                                                        , pv_strRegSetting As String _
                                                        ) As String
            Dim strRetVal As String = ""
            'Get a list of Expay database by client Id

            Dim lstExpayDbFiles As New List(Of String)
            ' pv_strRegSetting must name an existing folder; nothing here catches a failure from
            ' GetFiles, so it reaches the caller.
            lstExpayDbFiles = Directory.GetFiles(pv_strRegSetting.ToString, "*-expay.mdb", SearchOption.TopDirectoryOnly).ToList

            If lstExpayDbFiles.Count > 0 Then 'found some expay databases
                Dim lstExpayDbClientIds As New List(Of String)
                Dim nPosStart As Integer = 0
                Dim nPosEnd As Integer = 0
                Dim strClientId As String = ""

                For Each strExpayDB In lstExpayDbFiles
                    nPosStart = strExpayDB.LastIndexOfAny({"\"c, "/"c}) + 1
                    nPosEnd = strExpayDB.LastIndexOf("-")
                    ' Example: "c:\RLDATA\C100-expay.mdb" gives "C100", and a file named just
                    ' "-expay.mdb" gives an empty id.
                    strClientId = strExpayDB.Substring(nPosStart, nPosEnd - nPosStart)
                    lstExpayDbClientIds.Add(strClientId)
                Next
                '-------------------------------------------------------------------------------------
                Dim myEnabledClientIds As String = "" 'list of clients to enhance install parms
                For Each lstRow In pv_lstOfManifestClients
                    If lstExpayDbClientIds.Contains(lstRow(0)) Then
                        myEnabledClientIds = myEnabledClientIds & lstRow(0) & ", "
                    End If
                Next
                If Trim(myEnabledClientIds) <> "" Then myEnabledClientIds = myEnabledClientIds.Remove(myEnabledClientIds.Length - 2, 2) 'Take off the last ", "
                strRetVal = myEnabledClientIds
            End If

            Return strRetVal
        End Function
        ''' <summary>
        ''' Only GetSetting does anything here, and it neither creates the subkey nor shows
        ''' messages. It returns "" when the subkey is absent and DBNull when the value is absent.
        ''' SaveSetting and CreateSetting return "".
        ''' </summary>
        Public Function Db_ExpayRegistry(pv_strFunction As String, pv_strValueKey As String, pv_strValue As String) As Object
            'pv_strFunction- SaveSetting, GetSetting, CreateSetting 

            Dim myValuekey As Object = ""
            Dim myKey As String = "Software\VB and VBA Program Settings\PCInput\General"

            Select Case pv_strFunction

                Case "SaveSetting"

                Case "GetSetting"
                    Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(myKey)
                        If key Is Nothing Then
                            ' Key doesn't exist
                        Else
                            Try
                                ' ... Read value.
                                myValuekey = key.GetValue(pv_strValueKey)

                            Catch ex As Exception
                                myValuekey = Nothing

                            Finally
                                'When key is not available as string account is not defined Then return DBNull
                                If IsNothing(myValuekey) Then myValuekey = DBNull.Value
                                key.Close()
                            End Try
                        End If
                    End Using

                Case "CreateSetting"

            End Select
            Return myValuekey
        End Function
        ''' <summary>
        ''' Downloads the blob, then compares the local file's length with the blob's size. It
        ''' returns "Success" when they are equal and "Invalid file size- n" otherwise. A failed
        ''' download returns the download's error text.
        ''' </summary>
        Public Function GetCloudLog(pv_strAppendBlob As String, pv_strLocalFolderAndFileName As String) As String ' returns "success" or an error
            Dim strRetMsg As String = ""
            Try

                Dim strRetTextMsg As String = myRLCloudLibAPI.CloudDownload(pv_strAppendBlob, pv_strLocalFolderAndFileName)

                If strRetTextMsg.Contains("Error") Then
                    MessageBox.Show("Error downloading " & pv_strAppendBlob)
                    Return strRetTextMsg
                End If
                Dim objFileInfo As New System.IO.FileInfo(pv_strLocalFolderAndFileName)
                Dim lngLocalFileSize = objFileInfo.Length

                ' A failed size lookup returns -99999, which never equals a file length, so that
                ' case reports an invalid size.
                If myRLCloudLibAPI.CloudGetBlobSize(pv_strAppendBlob) = lngLocalFileSize Then
                    strRetMsg = "Success"
                Else
                    strRetMsg = "Invalid file size- " & lngLocalFileSize
                End If

            Catch ex As Exception
                strRetMsg = "Error in GetCloudLog- " & ex.Message
            End Try
            Return strRetMsg
        End Function
    End Class
End Module
