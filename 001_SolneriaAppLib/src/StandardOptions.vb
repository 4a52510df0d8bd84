Imports Microsoft.Office.Interop.Outlook
Imports Solneria.ExtensionLib
Imports System.Windows.Forms

Public Class StandardOptions
    Inherits CGeneric(Of StandardOptions)
    'start with declare options defaults:
    Public CallingWinForm As System.Windows.Forms.Form
    Public WinProgressDialogWorker As System.ComponentModel.BackgroundWorker

    'WRITTEN/EMPTY OPTIONS FOR TESTING:
    Public ClientId As String
    Public AppLogFilenameExtraInfo As String

    Public Sub New()

    End Sub

#Region "Methods"
    ''' <summary>
    ''' Only the calling form and ClientId are set here, and ClientId is always "SOLNERIA" after a
    ''' successful call.
    ''' </summary>
    Public Sub PopulateWithCallerInfo(pv_CallingAssembly As System.Reflection.Assembly, pv_CallingAssemblySubName As String, pv_EnvironmentDictionary As System.Collections.IDictionary, pv_CallingWinForm As System.Windows.Forms.Form)
        Try
            With Me
                .CallingWinForm = pv_CallingWinForm
                .ClientId = "SOLNERIA"
            End With
        Catch ex As Exception
            ' The failure is rethrown as a plain Exception carrying the formatted text, so callers
            ' cannot catch by the original exception type.
            Throw New Exception(ExtensionLib.ExtensionLib.xGetExceptionInfo(ex))
        End Try
    End Sub
#End Region
End Class
