Imports System.IO
Imports System.Net
Imports Solneria.ExtensionLib.ExtensionLib

''' <summary>
''' IRemoteFilesWorker on an FTP server through System.Net.FtpWebRequest (binary, passive). A
''' remote path is taken from the server's root, so "\a.zip" and "a.zip" are both ftp://host/a.zip.
''' </summary>
Public Class RemoteFilesWorkerFtp
    Implements IRemoteFilesWorker

    ''' <summary>
    ''' Only connection values are kept; each operation builds and sends its own request.
    ''' </summary>
    Private m_Parms As RemoteFilesWorkerParmsFtp

    Public Sub New(pv_Parms As RemoteFilesWorkerParmsFtp)
        m_Parms = pv_Parms
    End Sub

    ''' <summary>
    ''' Always returns a root-relative path with one leading "/": "a\b.zip" and "\a\b.zip" both give
    ''' "/a/b.zip", and "" gives "/".
    ''' </summary>
    Private Shared Function RemotePath(pv_RemoteFilepath As String) As String
        Return "/" & pv_RemoteFilepath.Replace("\", "/").TrimStart("/"c)
    End Function

    Private Function NewRequest(pv_RemoteFilepath As String, pv_Method As String) As FtpWebRequest
        Dim req As FtpWebRequest = CType(WebRequest.Create(m_Parms.HostConnString.TrimEnd("/"c) & RemotePath(pv_RemoteFilepath)), FtpWebRequest)
        req.Method = pv_Method
        req.Credentials = New NetworkCredential(m_Parms.User, m_Parms.Password)
        req.UseBinary = True
        req.UsePassive = True
        ' KeepAlive False closes the control connection after each request, so no connection is
        ' shared between calls.
        req.KeepAlive = False
        Return req
    End Function

    ''' <summary>
    ''' Asks for the file's size: an answer means it exists, "file unavailable" (550) means not.
    ''' </summary>
    Public Function FileExists(pv_RemoteFilepath As String) As Boolean Implements IRemoteFilesWorker.FileExists
        Try
            ' The inner Try turns only a 550 reply into False. Any other failure, such as a login
            ' or network error, passes to the outer Catch and is rethrown.
            Try
                ' Disposing the response inside Using releases the request before True is
                ' returned.
                Using resp As FtpWebResponse = CType(NewRequest(pv_RemoteFilepath, WebRequestMethods.Ftp.GetFileSize).GetResponse(), FtpWebResponse)
                    Return True
                End Using
            Catch exWeb As WebException When TypeOf exWeb.Response Is FtpWebResponse AndAlso CType(exWeb.Response, FtpWebResponse).StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable
                Return False
            End Try
        Catch ex As Exception
            ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    Public Sub Delete(pv_RemoteFilepath As String) Implements IRemoteFilesWorker.Delete
        Try
            ' Closing the response ends the exchange; an error reply surfaces as an exception from
            ' GetResponse.
            NewRequest(pv_RemoteFilepath, WebRequestMethods.Ftp.DeleteFile).GetResponse().Close()
        Catch ex As Exception
            ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub Upload(pv_LocalFilepath As String, pv_RemoteFilepath As String) Implements IRemoteFilesWorker.Upload
        Try
            Dim req As FtpWebRequest = NewRequest(pv_RemoteFilepath, WebRequestMethods.Ftp.UploadFile)
            ' The whole local file is copied and the request stream is closed before the reply is
            ' read below. Reading the reply first would leave the upload incomplete.
            Using fs As FileStream = File.OpenRead(pv_LocalFilepath), rs As Stream = req.GetRequestStream()
                fs.CopyTo(rs)
            End Using
            req.GetResponse().Close()
        Catch ex As Exception
            ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
            ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub Rename(pv_RemoteFilepathSource As String, pv_RemoteFilepathDest As String) Implements IRemoteFilesWorker.Rename
        Try
            Dim req As FtpWebRequest = NewRequest(pv_RemoteFilepathSource, WebRequestMethods.Ftp.Rename)
            ' RenameTo gets the destination in the same root-relative form, so both paths are
            ' resolved from the server's root.
            req.RenameTo = RemotePath(pv_RemoteFilepathDest)
            req.GetResponse().Close()
        Catch ex As Exception
            ex.Data.Add("pv_RemoteFilepathSource", pv_RemoteFilepathSource)
            ex.Data.Add("pv_RemoteFilepathDest", pv_RemoteFilepathDest)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

End Class
