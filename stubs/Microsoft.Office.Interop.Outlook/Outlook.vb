' STAND-IN for Microsoft.Office.Interop.Outlook (Outlook is a host program these machines lack).
' Only the members ServerOptions.SendOutlookEmail calls. MailItem.Send writes the message as a text
' file into the folder <temp path>/OutlookStandIn/Sent (file name: time stamp and a GUID, ".txt"):
' lines "From: " (SentOnBehalfOfName), "To: ", "Subject: ", "BodyFormat: ", one "Attachment: " per
' attachment, an empty line, then the body (HTMLBody when BodyFormat is olFormatHTML). ResolveAll is
' True when no recipient is blank.
Imports System.IO

Public Enum OlItemType
    olMailItem = 0
End Enum

Public Enum OlBodyFormat
    olFormatUnspecified = 0
    olFormatPlain = 1
    olFormatHTML = 2
End Enum

Public Class Application
    Public Function CreateItem(ItemType As OlItemType) As Object
        Return New MailItem
    End Function
End Class

Public Class Recipients
    Public ReadOnly Names As New List(Of String)

    Public Function Add(Name As String) As String
        Names.Add(Name)
        Return Name
    End Function

    Public Function ResolveAll() As Boolean
        Return Names.TrueForAll(Function(s) Not String.IsNullOrWhiteSpace(s))
    End Function
End Class

Public Class Attachments
    Public ReadOnly Sources As New List(Of String)

    Public Function Add(Source As Object) As String
        Sources.Add(CStr(Source))
        Return CStr(Source)
    End Function
End Class

Public Class MailItem
    Public Subject As String
    Public SentOnBehalfOfName As String
    Public Body As String
    Public HTMLBody As String
    Public BodyFormat As OlBodyFormat
    Public ReadOnly Recipients As New Recipients
    Public ReadOnly Attachments As New Attachments

    ''' <summary>Outlook saves a draft; the stand-in keeps the item in memory.</summary>
    Public Sub Save()
    End Sub

    Public Sub Send()
        Dim strFolderpath As String = Path.Combine(Path.GetTempPath(), "OutlookStandIn", "Sent")
        Directory.CreateDirectory(strFolderpath)
        Dim lines As New List(Of String) From {
            "From: " & SentOnBehalfOfName,
            "To: " & String.Join(";", Recipients.Names),
            "Subject: " & Subject,
            "BodyFormat: " & BodyFormat.ToString}
        For Each strSource As String In Attachments.Sources
            lines.Add("Attachment: " & strSource)
        Next
        lines.Add("")
        lines.Add(If(BodyFormat = OlBodyFormat.olFormatHTML, HTMLBody, Body))
        File.WriteAllLines(Path.Combine(strFolderpath, Now.ToString("yyyyMMdd_HHmmss_fff") & "_" & Guid.NewGuid.ToString("N") & ".txt"), lines)
    End Sub
End Class
