Option Explicit On
Option Strict On

Imports System.Collections
Imports System.IO
Imports System.Text.RegularExpressions
Imports Solneria.ExtensionLib
Imports Solneria.ExtensionLib.ExtensionLib

Public Class EnvironmentInfo
    Inherits CGeneric(Of EnvironmentInfo)

    '... Several of our user environment properties come from the collection of environment variables contained in the dictionary created by the Environment.GetEnvironmentVariables method.
    Public WinUserMachineName As String
    Public WinUserDomainName As String
    Public WinUserName As String
    Public WinUserNameCleaned As String
    Public WinUserTempFolderpath As String
    Public WinUserDomainEmail As String

    ''' <summary>
    ''' TEMP is required and gets a "SOLNERIA" subfolder, so "C:\Temp" becomes "C:\Temp\SOLNERIA",
    ''' and AppLogFile adds the app folder beneath it. USERNAME, USERDOMAIN and COMPUTERNAME may be
    ''' absent, which leaves their fields Nothing.
    ''' </summary>
    Sub New(ByVal pv_EnvironmentDictionary As Collections.IDictionary)
        Try
            '.. Loop through the collection of environment variables contained in the dictionary to set some of the properties.
            Dim ls_Key As String
            Dim loEntry As DictionaryEntry
            For Each loEntry In pv_EnvironmentDictionary
                ' Keys are upper-cased so matching ignores case, and "Temp" still matches.
                ls_Key = loEntry.Key.ToString.ToUpper
                Select Case ls_Key
                    Case "COMPUTERNAME"
                        WinUserMachineName = loEntry.Value.ToString
                    Case "USERDOMAIN"
                        WinUserDomainName = loEntry.Value.ToString
                    Case "USERNAME"
                        WinUserName = loEntry.Value.ToString
                        ' Keeps only ASCII letters, digits and spaces, so "a.b-1" becomes "ab1".
                        WinUserNameCleaned = Regex.Replace(WinUserName, "[^0-9a-zA-Z ]+?", "")
                    Case "TEMP"
                        WinUserTempFolderpath = Path.GetFullPath(loEntry.Value.ToString)
                End Select
            Next loEntry

            '... Set the domain email address.
            If Not String.IsNullOrEmpty(WinUserDomainName) And Not String.IsNullOrEmpty(WinUserName) Then
                ' Set only when both parts are present; otherwise it stays Nothing.
                WinUserDomainEmail = $"{WinUserName}@{WinUserDomainName}.com"
            End If

            '... Make sure our temp folder exist.
            If String.IsNullOrEmpty(WinUserTempFolderpath) Then
                Throw New ArgumentException("Could not locate environment var <TEMP> for user temp folder.")
            End If

            '... Add the folder here.
            WinUserTempFolderpath = Path.Combine(WinUserTempFolderpath, "SOLNERIA")

        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

End Class
