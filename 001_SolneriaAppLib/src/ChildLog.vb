''' <summary>
''' A log file that CAppLog renames, copies, mails and deletes with its main log.
''' </summary>
Public Class ChildLog
    Public UniqueSuffix As String
    Public Filepath As String
End Class
