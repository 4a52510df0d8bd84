''' <summary>
''' A worker for files on a remote store (FTP server or Azure Blob container). Remote paths are
''' relative to the store's root; "\" and "/" both separate folders.
''' </summary>
Public Interface IRemoteFilesWorker
    Function FileExists(pv_RemoteFilepath As String) As Boolean
    Sub Delete(pv_RemoteFilepath As String)
    Sub Upload(pv_LocalFilepath As String, pv_RemoteFilepath As String)
    Sub Rename(pv_RemoteFilepathSource As String, pv_RemoteFilepathDest As String)
End Interface

''' <summary>
''' Connection values of an FTP server: host as "ftp://host", user and password.
''' </summary>
Public Class RemoteFilesWorkerParmsFtp
    Public HostConnString As String
    Public User As String
    Public Password As String

    Public Sub New(pv_HostConnString As String, pv_User As String, pv_Password As String)
        HostConnString = pv_HostConnString
        User = pv_User
        Password = pv_Password
    End Sub
End Class

''' <summary>
''' Connection values of an Azure Blob container: storage connection string and container name.
''' </summary>
Public Class RemoteFilesWorkerParmsAzCloud
    Public ConnString As String
    Public ContainerName As String

    Public Sub New(pv_ConnString As String, pv_ContainerName As String)
        ConnString = pv_ConnString
        ContainerName = pv_ContainerName
    End Sub
End Class
