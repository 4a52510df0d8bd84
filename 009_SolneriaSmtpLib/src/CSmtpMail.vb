Imports System.Net
Imports System.Net.Mail
Imports Solneria.ExtensionLib.ExtensionLib

''' <summary>
''' Builds a mail message and sends it through an SMTP server over SSL (Office 365 style).
''' </summary>
Public Class CSmtpMail

    ''' <summary>
    ''' pv_To is a ";" list of addresses; blank entries are skipped. pv_AttachmentFilepaths may be
    ''' Nothing.
    ''' </summary>
    Public Shared Function CreatMailMsg(pv_Subject As String, pv_Body As String, pv_From As String, pv_To As String, pv_IsBodyHtml As Boolean, pv_AttachmentFilepaths() As String) As MailMessage
        Dim objMailMsg As MailMessage = Nothing
        Try
            objMailMsg = New MailMessage()
            objMailMsg.From = New MailAddress(pv_From)
            For Each strTo As String In pv_To.Split(";"c)
                If Not String.IsNullOrWhiteSpace(strTo) Then objMailMsg.To.Add(strTo.Trim)
            Next
            objMailMsg.Subject = pv_Subject
            objMailMsg.Body = pv_Body
            objMailMsg.IsBodyHtml = pv_IsBodyHtml
            If pv_AttachmentFilepaths IsNot Nothing Then
                For Each strFilepath As String In pv_AttachmentFilepaths
                    objMailMsg.Attachments.Add(New Attachment(strFilepath))
                Next
            End If
        Catch ex As Exception
            ex.Data.Add("pv_Subject", pv_Subject)
            ex.Data.Add("pv_From", pv_From)
            ex.Data.Add("pv_To", pv_To)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return objMailMsg
    End Function

    ''' <summary>
    ''' Sends pv_MailMsg through pv_Host:pv_Port with SSL and the given user and password.
    ''' pv_Timeout is in milliseconds.
    ''' </summary>
    Public Shared Sub SendMailMsgViaSmtpOffice365(pv_Host As String, pv_User As String, pv_Pwd As String, pv_Port As Integer, pv_Timeout As Integer, pv_MailMsg As MailMessage)
        Try
            Using objSmtp As New SmtpClient(pv_Host, pv_Port)
                objSmtp.DeliveryMethod = SmtpDeliveryMethod.Network
                objSmtp.UseDefaultCredentials = False
                objSmtp.Credentials = New NetworkCredential(pv_User, pv_Pwd)
                objSmtp.EnableSsl = True
                objSmtp.Timeout = pv_Timeout
                objSmtp.Send(pv_MailMsg)
            End Using
        Catch ex As Exception
            ex.Data.Add("pv_Port", pv_Port)
            ex.Data.Add("pv_Timeout", pv_Timeout)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

End Class
