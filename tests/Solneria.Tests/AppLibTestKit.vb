Imports System.Collections
Imports Solneria.AppLib

''' <summary>
''' What the tests share: a temp folder, an environment and app, and a timer
''' that reads and closes the modal windows a call opens on the test's thread.
''' </summary>
Friend Module AppLibTestKit
    Public Function NewTempDir() As String
        Dim lv_Dir As String = Path.Combine(Path.GetTempPath(), "applibtest_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lv_Dir)
        Return lv_Dir
    End Function

    Public Function NewEnv(pv_TempDir As String) As EnvironmentInfo
        Return New EnvironmentInfo(New Hashtable From {{"Temp", pv_TempDir}, {"USERNAME", "t.user-1"}, {"USERDOMAIN", "DOM"}, {"COMPUTERNAME", "PC1"}})
    End Function

    Public Function NewApp(Optional pv_Form As Form = Nothing) As AppInfo
        Return New AppInfo(GetType(AppLibTestKit).Assembly, "D Test", pv_Form)
    End Function

    ''' <summary>
    ''' A log made with the WinAppAtClient preset (it never mails); pv_OptionsXml, when given, replaces
    ''' its options by ones read from that XML text.
    ''' </summary>
    Public Function NewLog(pv_TempDir As String, pv_Mode As AppUiModes, Optional pv_OptionsXml As String = Nothing) As CAppLog
        Dim lv_Log As New CAppLog(pv_Mode, NewApp(), NewEnv(pv_TempDir), LoggingOptionsTypes.WinAppAtClient)
        If pv_OptionsXml IsNot Nothing Then
            Dim lv_Xml As String = Path.Combine(pv_TempDir, "options.xml")
            File.WriteAllText(lv_Xml, pv_OptionsXml)
            lv_Log.LoggingOptions = New LoggingOptions(lv_Xml)
        End If
        Return lv_Log
    End Function

    ''' <summary>
    ''' The texts of a control and its children; Mono draws a message box's text from msgbox_text.
    ''' </summary>
    Public Sub TextOf(pv_Control As Control, pv_Seen As List(Of String))
        pv_Seen.Add(pv_Control.Text)
        Dim lv_Field As Reflection.FieldInfo = pv_Control.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If lv_Field IsNot Nothing Then pv_Seen.Add(CStr(lv_Field.GetValue(pv_Control)))
        For Each lv_Child As Control In pv_Control.Controls
            TextOf(lv_Child, pv_Seen)
        Next
    End Sub

    ''' <summary>
    ''' Every 100 ms the texts of each open modal window go into pv_Seen; then pv_Act runs on it
    ''' (default: Close). Dispose the timer after the call.
    ''' </summary>
    Public Function OnModal(pv_Seen As List(Of String), Optional pv_Act As Action(Of Form) = Nothing) As System.Windows.Forms.Timer
        Dim lv_Timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler lv_Timer.Tick,
            Sub()
                For Each lv_Form As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal AndAlso f.Visible).ToList
                    SyncLock pv_Seen
                        TextOf(lv_Form, pv_Seen)
                    End SyncLock
                    If pv_Act Is Nothing Then lv_Form.Close() Else pv_Act(lv_Form)
                Next
            End Sub
        lv_Timer.Start()
        Return lv_Timer
    End Function

    ''' <summary>
    ''' Runs pv_Act with the explorer.exe stand-in of stubs/ recording into a file; returns what it recorded.
    ''' </summary>
    Public Function ExplorerOpened(pv_Dir As String, pv_Act As Action) As String
        Dim lv_Log As String = Path.Combine(pv_Dir, "explorer.log")
        Environment.SetEnvironmentVariable("EXPLORER_STANDIN_LOG", lv_Log)
        Try
            pv_Act()
            For i As Integer = 1 To 200
                If File.Exists(lv_Log) Then Exit For
                Threading.Thread.Sleep(50)
            Next
            Return File.ReadAllText(lv_Log).TrimEnd()
        Finally
            Environment.SetEnvironmentVariable("EXPLORER_STANDIN_LOG", Nothing)
        End Try
    End Function

    ''' <summary>
    ''' The exception that pv_Act throws, or Nothing.
    ''' </summary>
    Public Function Thrown(pv_Act As Action) As Exception
        Try
            pv_Act()
        Catch ex As Exception
            Return ex
        End Try
        Return Nothing
    End Function

    Public Function Thrown(pv_Message As String) As Exception
        Try
            Throw New InvalidOperationException(pv_Message)
        Catch ex As Exception
            Return ex
        End Try
    End Function

    ''' <summary>
    ''' Runs pv_Act with the thread's culture set to pv_Name, then puts the old one back.
    ''' </summary>
    Public Sub InCulture(pv_Name As String, pv_Act As Action)
        Dim lv_Old As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(pv_Name)
        Try
            pv_Act()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lv_Old
        End Try
    End Sub

    Public Sub DeleteDir(pv_Dir As String)
        If Directory.Exists(pv_Dir) Then Directory.Delete(pv_Dir, True)
    End Sub
End Module
