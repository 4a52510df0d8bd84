' Lists every file below a local folder, subfolders included, and turns each into a LocalFileInfo,
' which maps the path under a root to a cloud container name and a blob path. The shared functions
' take the folder and the root as arguments. The instance methods pass the stored folder and use
' it as the root as well.
Imports Solneria.ExtensionLib.ExtensionLib
Imports System.Collections.Generic
Imports System.IO

Namespace CloudFileHelpers
Public Class LocalFolder

    Private _LocalFolderpath As String
    ReadOnly Property LocalFolderpath
        Get
            Return _LocalFolderpath
        End Get
    End Property

    Public Shared Function GetListOfFilepaths(ByVal pv_LocalFolderpath As String) As List(Of String)
        Dim retList As New List(Of String)
        Try
            ' With AllDirectories, the "*.*" pattern returns the files of every subfolder, each
            ' path starting with the given folder path.
            Dim files() As String = Directory.GetFiles(pv_LocalFolderpath, "*.*", SearchOption.AllDirectories)
            For Each filepath As String In files
                retList.Add(filepath)
            Next

        Catch ex As Exception
            ex.Data.Add("pv_LocalFolderpath", pv_LocalFolderpath)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
        Return retList
    End Function

    Public Shared Function GetListOfLocalFileInfo(ByVal pv_LocalFolderpath As String, ByVal pv_LocalNonCloudRootPath As String) As List(Of LocalFileInfo)
        Dim retList As New List(Of LocalFileInfo)
        Try
            ' Each path must start with the root, and one file whose mapping throws aborts the
            ' whole list.
            For Each filepath As String In GetListOfFilepaths(pv_LocalFolderpath)
                retList.Add(New LocalFileInfo(filepath, pv_LocalNonCloudRootPath))
            Next

        Catch ex As Exception
            ex.Data.Add("pv_LocalFolderpath", pv_LocalFolderpath)
            ex.Data.Add("pv_LocalNonCloudRootPath", pv_LocalNonCloudRootPath)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
        Return retList
    End Function

    Public Sub New(ByVal pv_LocalFolderpath As String)
        Try
            _LocalFolderpath = pv_LocalFolderpath

        Catch ex As Exception
            ex.Data.Add("pv_LocalFolderpath", pv_LocalFolderpath)
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Sub

    Public Function GetListOfFilepaths() As List(Of String)
        Return GetListOfFilepaths(_LocalFolderpath)
    End Function

    Public Function GetListOfLocalFileInfo() As List(Of LocalFileInfo)
        Try
            ' With the folder as the root, "C:\data\logs\2\x.log" under "C:\data" maps to
            ' container "logs" and blob path "2/x.log". Files directly in the folder get an empty
            ' container name, and the folder path must have no trailing backslash.
            Return GetListOfLocalFileInfo(_LocalFolderpath, _LocalFolderpath)

        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex))
        End Try
    End Function

End Class
End Namespace
