''' <summary>
''' Writes timestamped messages to a log file whose path is fixed at construction, joining the given
''' folder with the filename AppLogFile builds from app, environment and stats info. WriteLog echoes
''' each line to Trace and appends it to that file, and WriteLogAddress exposes WriteLog as a
''' delegate so other code can log through it.
''' </summary>
Public Class CSimpleLog
    '======================================================================================
    'CSimpleLog / Version 2020-03-08C
    '======================================================================================

    Private m_AppLogFilepath As String
    Dim m_applogfile As AppLogFile

    Public ReadOnly Property WriteLogAddress As WriteLogDelegate
        Get
            Return AddressOf WriteLog
        End Get
    End Property

    Public ReadOnly Property Filepath As String
        Get
            Return m_AppLogFilepath
        End Get
    End Property

    Public Sub New(pv_Folderpath As String, pv_appinfo As AppInfo, pv_envinfo As EnvironmentInfo, pv_applogstats As AppLogStats)
        Dim lv_applogfile As New AppLogFile(pv_appinfo, pv_envinfo, pv_applogstats)
        ' The AppLogFile is needed here only for its Filename.
        m_AppLogFilepath = IO.Path.Combine(pv_Folderpath, lv_applogfile.Filename)
    End Sub

    Public Delegate Sub WriteLogDelegate(pv_Message As String)

    Public Sub WriteLog(pv_Message As String)
        ' CStr(Now) formats the timestamp with the current culture's date and time settings.
        Dim lv_logpacket As String = CStr(Now) & "..." & pv_Message
        Trace.WriteLine(lv_logpacket)

        'THIS IS THE IMPORTANT PART OF THIS SUB:
        IO.File.AppendAllText(m_AppLogFilepath, lv_logpacket & Environment.NewLine)
    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("AppLogFilepath: {0}", m_AppLogFilepath.ToString)
    End Function
End Class
