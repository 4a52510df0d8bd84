Imports System.ComponentModel
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Solneria.ExtensionLib
Imports Solneria.ExtensionLib.ExtensionLib

''' <summary>
''' What CAppLog knows of the running application: its names, its main form and, while
''' RunAppAsyncWithProgress runs, the background worker that SendMessage reports progress to.
''' </summary>
Public Class AppInfo
    Inherits CGeneric(Of AppInfo)

    Public AppName As String
    Public AppNameCleaned As String
    Public AppCaption As String
    Public AppWinForm As Form
    Public AppBackgroundWorker As BackgroundWorker

    ''' <summary>
    ''' AppName is the calling assembly's name, followed by pv_CallingAssemblySubName when one is
    ''' given, as in "ExpayDownload Client". AppNameCleaned keeps only ASCII letters, digits and
    ''' spaces of it; AppCaption adds the assembly version, as in "ExpayDownload Client 1.0.0.0".
    ''' </summary>
    Public Sub New(pv_CallingAssembly As Assembly, Optional pv_CallingAssemblySubName As String = "", Optional pv_AppWinForm As Form = Nothing)
        Try
            Dim objName As AssemblyName = pv_CallingAssembly.GetName()
            AppName = objName.Name
            If Not String.IsNullOrWhiteSpace(pv_CallingAssemblySubName) Then AppName &= " " & pv_CallingAssemblySubName
            AppNameCleaned = Regex.Replace(AppName, "[^0-9a-zA-Z ]+?", "")
            AppCaption = AppName & " " & objName.Version.ToString
            AppWinForm = pv_AppWinForm
        Catch ex As Exception
            ex.Data.Add("pv_CallingAssemblySubName", pv_CallingAssemblySubName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' A message box titled AppCaption, owned by AppWinForm when there is one.
    ''' </summary>
    Public Function ShowAppMessageBox(pv_Message As String, pv_Buttons As MessageBoxButtons, pv_Icon As MessageBoxIcon) As DialogResult
        Try
            Return MessageBox.Show(AppWinForm, pv_Message, AppCaption, pv_Buttons, pv_Icon)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

End Class
