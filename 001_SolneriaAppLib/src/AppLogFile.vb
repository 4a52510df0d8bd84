Option Explicit On
Option Strict On

Imports System.IO
Imports Solneria.ExtensionLib
Imports Solneria.ExtensionLib.ExtensionLib

''' <summary>
''' One temp log file per run. The path is fixed when the object is constructed, and every write
''' appends straight to disk with nothing buffered.
''' </summary>
Public Class AppLogFile
    Inherits CGeneric(Of AppLogFile)

#Region " TempLog Declarations "
    Public UsersAppTempFolderpath As String  '... Folderpath to the user's app temp log file.
    Public Filename As String
    Public Filepath As String
#End Region


    ''' <summary>
    ''' The name carries the start time to the second, as in
    ''' "App_User_yyyyMMdd_HHmmss_Temp_Log.txt", so two runs by one user started in the same second
    ''' share and append to one file.
    ''' </summary>
    Sub New(ByVal pv_AppInfo As AppInfo, ByVal pv_EnvironmentInfo As EnvironmentInfo, ByVal pv_AppLogStats As AppLogStats)
        Try
            '... Set the Users App Temp folderpath and make sure it exists.
            UsersAppTempFolderpath = Path.Combine(pv_EnvironmentInfo.WinUserTempFolderpath, pv_AppInfo.AppNameCleaned)
            '... The app temp log is unique for each run of the app and can accumulate across multiple days.
            Filename = $"{pv_AppInfo.AppNameCleaned}_{pv_EnvironmentInfo.WinUserNameCleaned}_{pv_AppLogStats.StartTime.ToString("yyyyMMdd_HHmmss")}_Temp_Log.txt"
            Filepath = Path.Combine(UsersAppTempFolderpath, Filename)
            '... Create the folderpath if it does not exist.
            CreateUsersAppTempFolderpath()

            '... We are NOT writing anything to the log file at this point in the code.
            '....... A file will not actually be created until we write to it.
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' This must run after UsersAppTempFolderpath is set. An existing folder is left untouched.
    ''' </summary>
    Private Sub CreateUsersAppTempFolderpath()
        Try
            If String.IsNullOrWhiteSpace(UsersAppTempFolderpath) Then
                Throw New ArgumentException("UsersAppTempFolderpath has not been set.")
            End If
            Try
                If Not Directory.Exists(UsersAppTempFolderpath) Then
                    Directory.CreateDirectory(UsersAppTempFolderpath)
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("Could not create folder <{0}>.", UsersAppTempFolderpath) & Environment.NewLine & xGetExceptionInfo(ex, ""))
            End Try
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub


    Public Sub ExploreToFolder()
        Try
            PubLib.ExploreToFolderpath(Path.GetDirectoryName(Filepath))
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub


#Region " Write Log Temp File - Contents "

    Public Sub Write(ByVal pv_Contents As String)
        Try
            ' AppendAllText creates the file on the first write and opens and closes it on each
            ' call. If the folder has been removed since construction, this throws.
            File.AppendAllText(Filepath, pv_Contents)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub WriteLine(Optional pv_Contents As String = "")
        Try
            ' The text and the newline are two separate appends, not one atomic write.
            Write(pv_Contents)
            Write(Environment.NewLine)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub Write(pv_Format As String, ParamArray pv_Args As String())
        Try
            ' With no arguments the text is written as is, so braces in plain text cannot make
            ' String.Format throw.
            If pv_Args.Length = 0 Then
                Write(pv_Format)
            Else
                Write(String.Format(pv_Format, pv_Args))
            End If
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub WriteLine(pv_Format As String, ParamArray pv_Args As String())
        Try
            If pv_Args.Length = 0 Then
                WriteLine(pv_Format)
            Else
                WriteLine(String.Format(pv_Format, pv_Args))
            End If
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

#End Region

End Class
