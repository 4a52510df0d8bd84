Imports Solneria.AzCloudLib
Imports Solneria.ExtensionLib.ExtensionLib

''' <summary>
''' IRemoteFilesWorker on one Azure Blob container, through AzCloudClient and AzCloudContainer.
''' A remote path becomes a blob name with "/" separators, so "logs\a.log" is the blob "logs/a.log".
''' </summary>
Public Class RemoteFilesWorkerAzCloud
    Implements IRemoteFilesWorker

    ''' <summary>
    ''' The container is looked up once, in the constructor, and every operation below goes through
    ''' it.
    ''' </summary>
    Private m_Container As AzCloudContainer

    Public Sub New(pv_Parms As RemoteFilesWorkerParmsAzCloud)
        Try
            ' A bad connection string or container name fails here, wrapped with its exception
            ' info, before any file call is made.
            m_Container = New AzCloudClient(pv_Parms.ConnString).GetContainer(pv_Parms.ContainerName)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Turns "\" into "/" and drops leading slashes, so "\logs\a.log" becomes "/logs/a.log" and
    ''' then "logs/a.log". An empty path stays "".
    ''' </summary>
    Private Shared Function BlobName(pv_RemoteFilepath As String) As String
        Return pv_RemoteFilepath.Replace("\", "/").TrimStart("/"c)
    End Function

    Public Function FileExists(pv_RemoteFilepath As String) As Boolean Implements IRemoteFilesWorker.FileExists
        Try
            ' The container's answer is converted with CBool so the interface's Boolean comes back
            ' whatever type that call returns.
            Return CBool(m_Container.FileExists(BlobName(pv_RemoteFilepath)))
        Catch ex As Exception
            ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    Public Sub Delete(pv_RemoteFilepath As String) Implements IRemoteFilesWorker.Delete
        Try
            ' The blob name, not the raw path, is passed on, so "a\b.log" and "a/b.log" delete the
            ' same blob.
            m_Container.DeleteFile(BlobName(pv_RemoteFilepath))
        Catch ex As Exception
            ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub Upload(pv_LocalFilepath As String, pv_RemoteFilepath As String) Implements IRemoteFilesWorker.Upload
        Try
            ' Only the remote side is normalised; the local path goes to UploadFile as given.
            m_Container.UploadFile(pv_LocalFilepath, BlobName(pv_RemoteFilepath))
        Catch ex As Exception
            ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
            ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub Rename(pv_RemoteFilepathSource As String, pv_RemoteFilepathDest As String) Implements IRemoteFilesWorker.Rename
        Try
            ' Both ends pass through BlobName, so source and destination may mix "\" and "/".
            m_Container.RenameFile(BlobName(pv_RemoteFilepathSource), BlobName(pv_RemoteFilepathDest))
        Catch ex As Exception
            ex.Data.Add("pv_RemoteFilepathSource", pv_RemoteFilepathSource)
            ex.Data.Add("pv_RemoteFilepathDest", pv_RemoteFilepathDest)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

End Class
