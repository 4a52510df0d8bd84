' Wraps one append blob in an Azure Storage container, found by name, and passes existence checks,
' file upload and download, deletion, server-side copy, rename, creation and text appends to the
' SDK's CloudAppendBlob. The constructor builds the blob reference once, and every later call goes
' through it. Rename is the only method that replaces that reference, and it changes the stored
' name at the same time. Create has to run before the first Append, because appending only adds to
' a blob that already exists. Every catch except the one in Create throws a new plain Exception
' whose message comes from xGetExceptionInfo, most of them after adding the blob name and
' arguments to the original exception's Data.
Imports System.Threading
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Blob
Imports System.IO
Imports Microsoft.WindowsAzure.Storage.Auth
Imports Solneria.ExtensionLib.ExtensionLib

Public Class AzCloudAppendBlob

    Implements IDisposable
    Private _AzCloudContainer As AzCloudContainer
    ''' <summary>
    ''' Kept in step with _CloudAppendBlob, and Rename changes both only after the source blob has
    ''' been deleted.
    ''' </summary>
    Private _AppendBlobName As String
    ''' <summary>
    ''' Set from the container in the constructor, swapped by Rename for the new name's reference,
    ''' and set to Nothing by Dispose, after which any member that uses it fails.
    ''' </summary>
    Private _CloudAppendBlob As CloudAppendBlob
    Private _BlockBlobInfo As BlockBlobInfo

    Public ReadOnly Property AppendBlobName() As String
        Get
            Return _AppendBlobName
        End Get
    End Property

    Public ReadOnly Property AzCloudContainer() As AzCloudContainer
        Get
            Return _AzCloudContainer
        End Get
    End Property

    Public ReadOnly Property CloudAppendBlob() As CloudAppendBlob
        Get
            Return _CloudAppendBlob
        End Get
    End Property

    ''' <summary>
    ''' Each read makes two server calls, Exists and then FetchAttributes, and builds a new
    ''' BlockBlobInfo. It returns Nothing when the blob is missing, and Modified is the service's
    ''' last-modified time converted to local time.
    ''' </summary>
    Public ReadOnly Property BlockBlobInfo() As BlockBlobInfo
        Get
            Dim retBBI As BlockBlobInfo = Nothing

            Try
                If _CloudAppendBlob.Exists Then
                    _CloudAppendBlob.FetchAttributes()
                    retBBI = New BlockBlobInfo()
                    With retBBI
                        .Name = _CloudAppendBlob.Name
                        .Modified = _CloudAppendBlob.Properties.LastModified.Value.DateTime.ToLocalTime
                        .Size = _CloudAppendBlob.Properties.Length
                        .Uri = _CloudAppendBlob.Uri
                        .ContentType = _CloudAppendBlob.Properties.ContentType
                    End With
                End If

            Catch ex As Exception
                Throw New Exception(xGetExceptionInfo(ex))
            End Try

            Return retBBI
        End Get
    End Property

    Sub New(ByVal pv_AzCloudContainer As AzCloudContainer, ByVal pv_AppendBlobName As String)
        Try
            _AzCloudContainer = pv_AzCloudContainer
            _AppendBlobName = pv_AppendBlobName
            ' The container is read through the AzCloudContainer property, which returns the field
            ' assigned above, so that assignment has to stay first. Building the reference does
            ' not contact the service, so the blob need not exist yet.
            _CloudAppendBlob = AzCloudContainer.CloudBlobContainer.GetAppendBlobReference(pv_AppendBlobName)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Only clears the blob reference, so no member that uses the blob may be called afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _CloudAppendBlob = Nothing
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    Public Function ExistsOnServer() As Boolean
        Dim bRetval As Boolean = False
        Try
            bRetval = _CloudAppendBlob.Exists
        Catch ex As Exception
            ex.Data.Add("_AppendBlobName", _AppendBlobName)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
        Return bRetval
    End Function

    Public Sub Download(ByVal pv_LocalFilepath As String)
        Try
            If File.Exists(pv_LocalFilepath) Then
                File.Delete(pv_LocalFilepath)
            End If

            ' FileMode.Create makes the file before any data arrives, so a failed download can
            ' leave an empty or partial file at the path.
            Using fs As New System.IO.FileStream(pv_LocalFilepath, IO.FileMode.Create)
                _CloudAppendBlob.DownloadToStream(fs)
            End Using

            If Not File.Exists(pv_LocalFilepath) Then
                Throw New Exception("Local file not found after download.")
            End If

        Catch ex As Exception
            ex.Data.Add("_AppendBlobName", _AppendBlobName)
            ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    Public Function Upload(ByVal pv_LocalFilepath As String) As Uri
        Dim uriRetval As Uri = Nothing
        Try
            Using fs As FileStream = File.OpenRead(pv_LocalFilepath)
                ' UploadFromStream writes the whole file as the blob and replaces any earlier
                ' content, unlike Append, which adds to the end.
                _CloudAppendBlob.UploadFromStream(fs)
            End Using

            If Not _CloudAppendBlob.Exists() Then
                Throw New Exception("File not found after upload.")
            End If

            uriRetval = _CloudAppendBlob.Uri
        Catch ex As Exception
            ex.Data.Add("_AppendBlobName", _AppendBlobName)
            ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
        Return uriRetval
    End Function

    Public Sub Delete()

        Try
            ' Checking first turns the deletion of a missing blob into a no-op rather than a
            ' server error.
            If _CloudAppendBlob.Exists = True Then
                _CloudAppendBlob.Delete()
            End If
        Catch ex As Exception
            ex.Data.Add("_AppendBlobName", _AppendBlobName)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try

    End Sub

    Public Sub CopyTo(ByVal pv_AzCloudAppendBlobDestination As AzCloudAppendBlob)
        Try
            Dim l_CloudAppendBlob_Destination As CloudAppendBlob
            l_CloudAppendBlob_Destination = pv_AzCloudAppendBlobDestination._CloudAppendBlob

            ' StartCopy only starts a copy on the service, and the destination's CopyState then
            ' records its progress.
            l_CloudAppendBlob_Destination.StartCopy(_CloudAppendBlob)

            ' Waits while the status is Pending and refetches the destination's attributes every
            ' 500 ms so that CopyState is current. Any other status ends the loop, and only
            ' Success gets past the check below.
            While l_CloudAppendBlob_Destination.CopyState.Status = CopyStatus.Pending
                Thread.Sleep(500)
                l_CloudAppendBlob_Destination.FetchAttributes()
            End While

            Dim cs As CopyStatus = l_CloudAppendBlob_Destination.CopyState.Status
            Dim csStr As String = l_CloudAppendBlob_Destination.CopyState.ToString
            If cs <> CopyStatus.Success Then
                Throw New Exception(String.Format("Copy failed: {0} - {1}", cs, csStr))
            End If

            If l_CloudAppendBlob_Destination.Exists = False Then
                Throw New Exception("Remote copy not found.")
            End If

            l_CloudAppendBlob_Destination = Nothing

        Catch ex As Exception
            ex.Data.Add("_AppendBlobName", _AppendBlobName)
            ex.Data.Add("pv_AzCloudAppendBlobDestination.AppendBlobName", pv_AzCloudAppendBlobDestination.AppendBlobName)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    ''' <summary>
    ''' The order is: clear the target name, copy, delete the source, then repoint this object. If
    ''' the copy throws, the source and this object are unchanged. If deleting the source fails,
    ''' both blobs exist and this object keeps the old name. The blob's own name leaves it as it is.
    ''' </summary>
    Public Sub Rename(ByVal pv_NewAppendBlobName As String)
        Try
            ' An equal name returns before any server call, because otherwise the target delete
            ' below would remove the source itself before the copy.
            If pv_NewAppendBlobName = _AppendBlobName Then Exit Sub
            Dim l_NewAzCloudAppendBlob As New AzCloudAppendBlob(AzCloudContainer, pv_NewAppendBlobName)
            If l_NewAzCloudAppendBlob.ExistsOnServer Then
                l_NewAzCloudAppendBlob.Delete()
            End If

            CopyTo(l_NewAzCloudAppendBlob)

            _CloudAppendBlob.Delete()
            _AppendBlobName = pv_NewAppendBlobName
            ' This object takes over the new wrapper's blob reference, and the wrapper itself is
            ' not kept.
            _CloudAppendBlob = l_NewAzCloudAppendBlob._CloudAppendBlob
            ' At this point the source is already gone and this object carries the new name, so a
            ' throw here records the new name under _AppendBlobName.
            If Not _CloudAppendBlob.Exists() Then
                Throw New Exception("Remote file not found after rename.")
            End If
        Catch ex As Exception
            ex.Data.Add("_AppendBlobName", _AppendBlobName)
            ex.Data.Add("pv_NewAppendBlobName", pv_NewAppendBlobName)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    Public Sub Create()
        Try
            ' Create never throws. Use ExistsOnServer to confirm the blob is there. An existing blob
            ' is kept with its appended text.
            _CloudAppendBlob.CreateOrReplace(AccessCondition.GenerateIfNotExistsCondition, Nothing, Nothing)
        Catch ex As Exception
            ex.Data.Add("_AppendBlobName", _AppendBlobName)
            'Continue if the blob already exists.
            'Do not error if "The specified blob already exists. The request may also fail if there are circular append requests to the same append blob and the condition parameter for append position is specified."
        End Try
    End Sub

    Public Sub Append(ByVal pv_StringToAppend As String)
        Try
            ' AppendText adds the string at the end of the blob as a new block.
            _CloudAppendBlob.AppendText(pv_StringToAppend)
        Catch ex As Exception
            ex.Data.Add("_AppendBlobName", _AppendBlobName)
            ex.Data.Add("pv_StringToAppend", pv_StringToAppend)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

End Class
