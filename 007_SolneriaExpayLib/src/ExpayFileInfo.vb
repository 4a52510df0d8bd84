Imports System.IO
Imports System.Text.RegularExpressions
Imports Solneria.ExtensionLib.ExtensionLib

''' <summary>
''' Reads an Expay file name: a client transmission "<ClientId>-Expay-<TransmissionId>.zip" or an
''' Expay database "<ClientId>-Expay.mdb" / "<ClientId>-Expay.solneria". Case is ignored. Any other
''' name is ExpayFileTypes.Unknown with empty ClientId and TransmissionId.
''' </summary>
Public Class ExpayFileInfo

    Public Filepath As String
    Public Filename As String
    Public FilenameBase As String
    Public ClientId As String = ""
    Public TransmissionId As String = ""
    Public ExpayFileType As ExpayFileTypes = ExpayFileTypes.Unknown

    Private Shared ReadOnly rgxExpay As New Regex("^(?<ClientId>.+)-Expay-(?<TransmissionId>\d+)\.zip$", RegexOptions.IgnoreCase)
    Private Shared ReadOnly rgxExpayDb As New Regex("^(?<ClientId>.+)-Expay\.(mdb|solneria)$", RegexOptions.IgnoreCase)

    Public Sub New(pv_Filepath As String)
        Try
            Filepath = pv_Filepath
            Filename = Path.GetFileName(pv_Filepath)
            FilenameBase = Path.GetFileNameWithoutExtension(pv_Filepath)
            Dim m As Match = rgxExpay.Match(Filename)
            If m.Success Then
                ExpayFileType = ExpayFileTypes.Expay
                ClientId = m.Groups("ClientId").Value
                TransmissionId = m.Groups("TransmissionId").Value
            Else
                m = rgxExpayDb.Match(Filename)
                If m.Success Then
                    ExpayFileType = ExpayFileTypes.ExpayDb
                    ClientId = m.Groups("ClientId").Value
                End If
            End If
        Catch ex As Exception
            ex.Data.Add("pv_Filepath", pv_Filepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Builds the file name of an Expay file. The transmission id may be the wildcard "*" for a
    ''' search pattern. pv_RptVwrId and pv_RptVwrXmlFileType name report viewer files; with
    ''' RptVwrXmlFileTypes.None (the only type) they add nothing.
    ''' </summary>
    Public Shared Function GetExpayFilename(pv_ExpayFileType As ExpayFileTypes, pv_ClientId As String, pv_RptVwrId As String, pv_TransmissionId As String, pv_RptVwrXmlFileType As RptVwrXmlFileTypes) As String
        Dim strReturnValue As String = ""
        Try
            Select Case pv_ExpayFileType
                Case ExpayFileTypes.Expay
                    strReturnValue = String.Format("{0}-Expay-{1}.zip", pv_ClientId, pv_TransmissionId)
                Case ExpayFileTypes.ExpayDb
                    strReturnValue = String.Format("{0}-Expay.mdb", pv_ClientId)
                Case Else
                    Throw New ArgumentException("No file name for pv_ExpayFileType.")
            End Select
        Catch ex As Exception
            ex.Data.Add("pv_ExpayFileType", pv_ExpayFileType)
            ex.Data.Add("pv_ClientId", pv_ClientId)
            ex.Data.Add("pv_TransmissionId", pv_TransmissionId)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return strReturnValue
    End Function

End Class
