' Wraps one block blob in an Azure Storage container by name and passes existence checks, file
' transfers, deletion, server-side copy and rename on to the SDK's CloudBlockBlob. The constructor
' makes the reference once and the methods share it. Only Rename points it, together with the
' stored name, at another blob. Rename is built from the class's own members: it clears the target
' with ExistsOnServer and Delete, copies with CopyTo, and then deletes the source. Each catch
' throws a new plain Exception whose message comes from xGetExceptionInfo, most after recording
' the blob name and arguments under Data keys.
Imports System.Threading
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Blob
Imports System.IO
Imports Microsoft.WindowsAzure.Storage.Auth
Imports Solneria.ExtensionLib.ExtensionLib

Public Class AzCloudBlockBlob
    Implements IDisposable
    Private _AzCloudContainer As AzCloudContainer
    Private _BlockBlobName As String
    ''' <summary>
    ''' Set in the constructor, replaced only by Rename, and set to Nothing by Dispose.
    ''' </summary>
    Private _CloudBlockBlob As CloudBlockBlob
    Private _BlockBlobInfo As BlockBlobInfo

    Public ReadOnly Property BlockBlobName() As String
        Get
            Return _BlockBlobName
        End Get
    End Property

    Public ReadOnly Property AzCloudContainer() As AzCloudContainer
        Get
            Return _AzCloudContainer
        End Get
    End Property

    Public ReadOnly Property CloudBlockBlob() As CloudBlockBlob
        Get
            Return _CloudBlockBlob
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a missing blob. Otherwise every read sends an existence check and an
    ''' attribute fetch to the server, and Size is the blob length in bytes.
    ''' </summary>
    Public ReadOnly Property BlockBlobInfo() As BlockBlobInfo
        Get
            Dim retBBI As BlockBlobInfo = Nothing

            Try
                If _CloudBlockBlob.Exists Then
                    _CloudBlockBlob.FetchAttributes()
                    retBBI = New BlockBlobInfo()
                    With retBBI
                        .Name = _CloudBlockBlob.Name
                        .Modified = _CloudBlockBlob.Properties.LastModified.Value.DateTime.ToLocalTime
                        .Size = _CloudBlockBlob.Properties.Length
                        .Uri = _CloudBlockBlob.Uri
                        .ContentType = _CloudBlockBlob.Properties.ContentType
                    End With
                End If

            Catch ex As Exception
                Throw New Exception(xGetExceptionInfo(ex))

            End Try

            Return retBBI
        End Get
    End Property

    Public Sub New(ByVal pv_AzCloudContainer As AzCloudContainer, ByVal pv_BlockBlobName As String)
        Try
            _AzCloudContainer = pv_AzCloudContainer
            _BlockBlobName = pv_BlockBlobName
            ' GetBlockBlobReference only builds the blob's address without contacting the service,
            ' so construction succeeds whether or not the blob exists.
            _CloudBlockBlob = AzCloudContainer.CloudBlobContainer.GetBlockBlobReference(pv_BlockBlobName)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _CloudBlockBlob = Nothing
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    Public Function ExistsOnServer() As Boolean
        Dim bRetval As Boolean = False
        Try
            bRetval = _CloudBlockBlob.Exists
        Catch ex As Exception
            ex.Data.Add("Block Blob", _BlockBlobName)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
        Return bRetval
    End Function

    Public Sub Download(ByVal pv_LocalFilepath As String)
        Try
            If File.Exists(pv_LocalFilepath) Then
                File.Delete(pv_LocalFilepath)
            End If

            ' The stream creates the file before the download starts, so a failed download can
            ' leave an empty or partial file behind.
            Using fs As New System.IO.FileStream(pv_LocalFilepath, IO.FileMode.Create)
                _CloudBlockBlob.DownloadToStream(fs)
            End Using

            If Not File.Exists(pv_LocalFilepath) Then
                Throw New Exception("Local file not found after download.")
            End If

        Catch ex As Exception
            ex.Data.Add("Block Blob", _BlockBlobName)
            ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
            Throw New Exception(xGetExceptionInfo(ex))

        End Try
    End Sub

    Public Function Upload(ByVal pv_LocalFilepath As String) As Uri
        Dim uriRetval As Uri = Nothing
        Try
            Using fs As FileStream = File.OpenRead(pv_LocalFilepath)
                ' Uploading replaces any existing blob of this name with the file's content.
                _CloudBlockBlob.UploadFromStream(fs)
            End Using

            If Not _CloudBlockBlob.Exists() Then
                Throw New Exception("File not found after upload.")
            End If

            uriRetval = _CloudBlockBlob.Uri
        Catch ex As Exception
            ex.Data.Add("Block Blob", _BlockBlobName)
            ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
            Throw New Exception(xGetExceptionInfo(ex))

        End Try
        Return uriRetval
    End Function

    Public Sub Delete()

        Try
            If _CloudBlockBlob.Exists = True Then
                _CloudBlockBlob.Delete()
            End If
        Catch ex As Exception
            ex.Data.Add("Block Blob", _BlockBlobName)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try

    End Sub

    Public Sub CopyTo(ByVal pv_AzCloudBlockBlobDestination As AzCloudBlockBlob)
        Try
            Dim l_CloudBlockBlob_Destination As CloudBlockBlob
            l_CloudBlockBlob_Destination = pv_AzCloudBlockBlobDestination._CloudBlockBlob

            ' The copy runs on the service, and this call returns at once, so the loop below waits
            ' for it.
            l_CloudBlockBlob_Destination.StartCopy(_CloudBlockBlob)

            ' Polls twice a second by refetching the destination's attributes, which refreshes
            ' CopyState. Any status other than Pending ends the wait.
            While l_CloudBlockBlob_Destination.CopyState.Status = CopyStatus.Pending
                Thread.Sleep(500)
                l_CloudBlockBlob_Destination.FetchAttributes()
            End While

            Dim cs As CopyStatus = l_CloudBlockBlob_Destination.CopyState.Status
            Dim csStr As String = l_CloudBlockBlob_Destination.CopyState.ToString
            ' A Failed or Aborted copy throws with the status and the CopyState text.
            If cs <> CopyStatus.Success Then
                Throw New Exception(String.Format("Copy failed: {0} - {1}", cs, csStr))
            End If

            If l_CloudBlockBlob_Destination.Exists = False Then
                Throw New Exception("Remote copy not found.")
            End If

            l_CloudBlockBlob_Destination = Nothing

        Catch ex As Exception
            ex.Data.Add("Block Blob", _BlockBlobName)
            ex.Data.Add("pv_AzCloudBlockBlobDestination.BlockBlobName", pv_AzCloudBlockBlobDestination.BlockBlobName)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    ''' <summary>
    ''' The source is deleted only after the copy has succeeded. If that delete fails, both blobs
    ''' remain and this object still points at the old name. The blob's own name leaves it as it is.
    ''' </summary>
    Public Sub Rename(ByVal pv_NewBlockBlobName As String)
        Try
            ' An equal name exits first, because without this check the target delete below would
            ' delete the source itself.
            If pv_NewBlockBlobName = _BlockBlobName Then Exit Sub
            Dim l_NewAzCloudBlockBlob As New AzCloudBlockBlob(AzCloudContainer, pv_NewBlockBlobName)
            ' Any blob already at the new name is deleted, so a rename overwrites it.
            If l_NewAzCloudBlockBlob.ExistsOnServer Then
                l_NewAzCloudBlockBlob.Delete()
            End If

            CopyTo(l_NewAzCloudBlockBlob)

            _CloudBlockBlob.Delete()
            _BlockBlobName = pv_NewBlockBlobName
            ' From here on this object refers to the new blob, and the temporary wrapper is
            ' dropped.
            _CloudBlockBlob = l_NewAzCloudBlockBlob._CloudBlockBlob
            If Not _CloudBlockBlob.Exists() Then
                Throw New Exception("Remote file not found after rename.")
            End If
        Catch ex As Exception
            ex.Data.Add("Block Blob", _BlockBlobName)
            ex.Data.Add("pv_NewBlockBlobName", pv_NewBlockBlobName)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub
End Class
