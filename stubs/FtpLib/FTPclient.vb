' STAND-IN for FtpLib.Utilities.FTP.FTPclient, a published FTP client class that NuGet does not
' serve. Only the constructor ServerOptions.GetExpayFtpClient calls; it keeps the values and
' connects to nothing.
Namespace Utilities.FTP

    Public Class FTPclient
        Private ReadOnly m_Hostname As String
        Private ReadOnly m_Username As String
        Private ReadOnly m_Password As String
        Private ReadOnly m_KeepAlive As Boolean

        Public Sub New(Hostname As String, Username As String, Password As String, KeepAlive As Boolean)
            m_Hostname = Hostname
            m_Username = Username
            m_Password = Password
            m_KeepAlive = KeepAlive
        End Sub
    End Class

End Namespace
