Namespace CloudFileHelpers
''' <summary>
''' Where a local file goes in the cloud: the container name and the blob path inside it.
''' </summary>
Public Class CloudFileInfo
    Private _CloudContainerName As String
    ReadOnly Property CloudContainerName As String
        Get
            Return _CloudContainerName
        End Get
    End Property

    Private _CloudFilepath As String
    ReadOnly Property CloudFilepath As String
        Get
            Return _CloudFilepath
        End Get
    End Property

    Public Sub New(ByVal pv_CloudContainerName As String, ByVal pv_CloudFilepath As String)
        _CloudContainerName = pv_CloudContainerName
        _CloudFilepath = pv_CloudFilepath
    End Sub
End Class
End Namespace
