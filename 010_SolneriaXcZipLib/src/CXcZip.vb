Imports Ionic.Zip
Imports Solneria.ExtensionLib.ExtensionLib

''' <summary>
''' Zip helpers, handing on to DotNetZip (Ionic.Zip).
''' </summary>
Public Class CXcZip

    ''' <summary>
    ''' Extracts every entry of pv_ZipFilepath into pv_DestFolderpath, overwriting files there, with
    ''' pv_Password for encrypted entries. pv_License was the former zip component's licence key;
    ''' DotNetZip takes none, so it is not used.
    ''' </summary>
    Public Shared Sub UnZip(pv_ZipFilepath As String, pv_DestFolderpath As String, pv_License As String, pv_Password As String)
        Try
            Using objZip As ZipFile = ZipFile.Read(pv_ZipFilepath)
                objZip.Password = pv_Password
                objZip.ExtractAll(pv_DestFolderpath, ExtractExistingFileAction.OverwriteSilently)
            End Using
        Catch ex As Exception
            ex.Data.Add("pv_ZipFilepath", pv_ZipFilepath)
            ex.Data.Add("pv_DestFolderpath", pv_DestFolderpath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

End Class
