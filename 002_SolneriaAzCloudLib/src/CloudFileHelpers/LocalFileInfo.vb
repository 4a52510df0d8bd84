Imports Solneria.ExtensionLib.ExtensionLib

Namespace CloudFileHelpers
''' <summary>
''' Maps one local file to a container name and a blob path, using its position below the root
''' folder.
''' </summary>
Public Class LocalFileInfo
    Private _LocalFilepath As String
    ReadOnly Property LocalFilepath
        Get
            Return _LocalFilepath
        End Get
    End Property

    Private _LocalNonCloudRootPath As String
    ReadOnly Property LocalNonCloudRootPath
        Get
            Return _LocalNonCloudRootPath
        End Get
    End Property

    Private _CloudFileInfo As CloudFileInfo
    ReadOnly Property CloudFileInfo As CloudFileInfo
        Get
            Return _CloudFileInfo
        End Get
    End Property

    Public Shared Function GetCloudFileInfo(ByVal pv_LocalFilepath As String, ByVal pv_LocalNonCloudRootPath As String) As CloudFileInfo
        Dim retCFI As CloudFileInfo = Nothing
        Try
            Dim cloudContainerName As String
            Dim cloudFilepath As String

            ' Example: the file "C:\root\docs\a\b.txt" with root "C:\root" gives "docs\a\b.txt".
            ' Only the leading root is cut off. Remove(0, 1) drops the backslash after the root, so
            ' the root must be given without a trailing backslash.
            cloudFilepath = pv_LocalFilepath.Substring(pv_LocalNonCloudRootPath.Length).Remove(0, 1)
            cloudContainerName = cloudFilepath.xBefore(IO.Path.DirectorySeparatorChar, True)
            ' Skips the container name and the one separator character after it, so "docs\a\b.txt"
            ' becomes "a\b.txt". A file right in the root has no container name and keeps its name.
            cloudFilepath = cloudFilepath.Substring(cloudContainerName.Length).Remove(0, If(cloudContainerName = "", 0, 1))
            ' Blob paths use forward slashes, so "a\b.txt" becomes "a/b.txt".
            cloudFilepath = cloudFilepath.Replace(IO.Path.DirectorySeparatorChar, "/")
            retCFI = New CloudFileInfo(cloudContainerName, cloudFilepath)

        Catch ex As Exception
            ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
            ex.Data.Add("pv_LocalNonCloudRootPath", pv_LocalNonCloudRootPath)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try

        Return retCFI
    End Function

    Public Sub New(ByVal pv_LocalFilepath As String, ByVal pv_LocalNonCloudRootPath As String)
        Try
            _LocalFilepath = pv_LocalFilepath
            _LocalNonCloudRootPath = pv_LocalNonCloudRootPath
            _CloudFileInfo = GetCloudFileInfo(pv_LocalFilepath, pv_LocalNonCloudRootPath)

        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    Public Sub AzUpload(ByVal pv_AzCloudClient As AzCloudClient)
        Try
            Using container As AzCloudContainer = pv_AzCloudClient.GetContainer(_CloudFileInfo.CloudContainerName)
                ' Any existing cloud file is removed first, so the upload replaces it. The
                ' container object is disposed when the block ends.
                container.DeleteFile(_CloudFileInfo.CloudFilepath)
                container.UploadFile(_LocalFilepath, _CloudFileInfo.CloudFilepath)
            End Using

        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub


End Class
End Namespace
