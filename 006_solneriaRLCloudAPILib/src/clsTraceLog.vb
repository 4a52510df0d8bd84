Imports System.Windows.Forms

Partial Public Module RLCloudAPILib
    ''' <summary>
    ''' Writes a local text log. OpenLog must run before WriteLog or CloseLog, because m_objWriter
    ''' stays Nothing until then and those calls would only show an error message.
    ''' </summary>
    Public Class clsTraceLog
        Private m_App As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Private m_objWriter As System.IO.StreamWriter
        Private m_strCaller As String
        Private m_OtherLogInfo As String
        Private m_strLogFolder As String = ""
        '-------------------------------------------------------------------------------------------
        '
        '-------------------------------------------------------------------------------------------
        Public Sub New(pv_App As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo, pv_strCaller As String, pv_OtherLogInfo As String, pv_LogLocation As String)
            Trace.WriteLine("clsTraceLog, Sub- New " & pv_strCaller)

            m_App = pv_App
            m_strCaller = pv_strCaller
            m_OtherLogInfo = Trim(pv_OtherLogInfo)
            m_strLogFolder = pv_LogLocation

        End Sub
        '-------------------------------------------------------------------------------------------
        'Subs
        Public Sub OpenLog()
            Trace.WriteLine("clsTraceLog, Sub- OpenLog " & m_strCaller)

            Try
                Dim myLogFileName As String
                Dim myLogFileName_FN As String ' without the path
                Dim strDate As String


                If Not System.IO.Directory.Exists(m_strLogFolder) Then
                    System.IO.Directory.CreateDirectory(m_strLogFolder)
                End If

                ' The file name joins title, date_time, user, caller and extra info with hyphens,
                ' e.g. "Title-<yyyyMMdd>_<HHmmss>-user-Caller-Info.log". The user name in it is
                ' what ClearLogs matches.
                strDate = DateAndTime.Now.Year.ToString & Format(DateAndTime.Now.Month, "00") & Format(DateAndTime.Now.Day, "00")
                strDate = strDate & "_"
                strDate = strDate & TimeOfDay.ToString("HHmmss")
                myLogFileName_FN = m_App.Title & "-" & strDate & "-" & Environment.UserName & "-" & m_strCaller & "-" & m_OtherLogInfo & ".log"
                myLogFileName = m_strLogFolder & "\" & myLogFileName_FN

                ' Opened in append mode, so reopening within the same second adds to the existing
                ' file.
                m_objWriter = New System.IO.StreamWriter(myLogFileName, True)

            Catch ex As Exception
                MessageBox.Show("Error in OpenLog - " & m_strLogFolder & "-" & ex.Message)
            End Try
        End Sub
        Public Sub WriteLog(strMSG As String)
            Try
                ' A bare CRLF writes a blank separator with no timestamp; any other message gets
                ' the current time in parentheses.
                If strMSG = vbCrLf Then
                    m_objWriter.WriteLine(vbCrLf)
                Else
                    m_objWriter.WriteLine(strMSG & " (" & Now & ")")
                End If

            Catch ex As Exception
                MessageBox.Show(ex.Message, "Open Log", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try

        End Sub
        Public Sub CloseLog()
            Trace.WriteLine("clsTraceLog, Sub- CloseLog " & m_strCaller)

            Try
                m_objWriter.Close()
                m_objWriter.Dispose()

            Catch ex As Exception
                MessageBox.Show(ex.Message, "Close Log", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End Sub
        ''' <summary>
        ''' Deletes files in the log folder whose creation time is more than 30 whole days ago and
        ''' whose full path contains the current user name. At 31 days a file is deleted; at exactly
        ''' 30 it is kept.
        ''' </summary>
        Public Sub ClearLogs()
            'Logs more than 30 days old will be deleted
            If System.IO.Directory.Exists(m_strLogFolder) Then
                For Each AFile As String In IO.Directory.GetFiles(m_strLogFolder)
                    Dim objAge As TimeSpan = Now.Subtract(
                    IO.File.GetCreationTime(AFile))
                    If objAge.Days > 30 AndAlso AFile.Contains(Environment.UserName) Then IO.File.Delete(AFile)
                Next
            End If
        End Sub
    End Class
End Module
