' Records the timing and outcome of one app run. StartTime is fixed when the object is built, and
' AppLogFile puts it into its file name. SetEndTime and CurrentElapsedTime measure from StartTime.
' Callers set UnhandledException, raise HandledExceptionCount or call SetResult(Failure) while the
' app runs, then call FinalizeStats last so that ResultType and Result reflect those signals.
Option Explicit On
Option Strict On

Imports Solneria.ExtensionLib
Imports Solneria.ExtensionLib.ExtensionLib

Public Class AppLogStats
    Inherits CGeneric(Of AppLogStats)

    Public StartTime As Date
    Public EndTime As Date
    Public ElapsedTime As String
    Public ClientIds As String
    Public HandledExceptionCount As Long
    Public ResultType As AppLogResultTypes
    Public Result As String
    Private _UnhandledException As Exception


    Sub New()
        ' Taken once here and never reset, so a stats object covers exactly one run; build it
        ' before AppLogFile, which needs StartTime.
        StartTime = Now
        ClientIds = ""
        HandledExceptionCount = 0
        ResultType = AppLogResultTypes.Processing
        _UnhandledException = Nothing
    End Sub

    Public Property UnhandledException As Exception
        Get
            Return _UnhandledException
        End Get
        Set(ByVal value As Exception)
            _UnhandledException = value
        End Set
    End Property

    Public ReadOnly Property UnhandledExceptionDetail As String
        Get
            Dim ls_Detail As String = ""
            Try
                ' With no unhandled exception the detail is an empty string, not Nothing.
                If _UnhandledException IsNot Nothing Then
                    ls_Detail = xGetExceptionDetail(UnhandledException)
                End If
            Catch ex As Exception
                ls_Detail = "An error occurred while collecting the app exception detail - " & xGetExceptionDetail(ex)
            End Try
            Return ls_Detail
        End Get
    End Property

    Public ReadOnly Property CurrentElapsedTime As String
        Get
            ' TimeSpan text in constant format, so 90.5 seconds since start reads
            ' "00:01:30.5000000".
            Return (Now - StartTime).ToString
        End Get
    End Property

    Public Sub SetEndTime()
        Try
            EndTime = Now
            ElapsedTime = (EndTime - StartTime).ToString
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub AddClientId(ByVal pv_ClientId As String)
        Try
            xAppendToStringList(ClientIds, pv_ClientId, "-", True)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub SetResult(ByVal pv_ResultType As AppLogResultTypes)
        Try
            ResultType = pv_ResultType
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Checks are ranked: an unhandled exception wins, then any handled exception, then an earlier
    ''' explicit Failure, else Success. For example, HandledExceptionCount = 2 with no unhandled
    ''' exception gives Failure and "2 handled exceptions were logged...".
    ''' </summary>
    Public Sub FinalizeStats()
        Dim ls_Result As String = ""
        Try
            If UnhandledException IsNot Nothing Then
                SetResult(AppLogResultTypes.Failure)
                ls_Result = "An unexpected error occurred."
            ElseIf HandledExceptionCount > 0 Then
                SetResult(AppLogResultTypes.Failure)
                ls_Result = $"{HandledExceptionCount.ToString} handled exceptions were logged while the app was running."
            ElseIf ResultType = AppLogResultTypes.Failure Then
                ls_Result = "The application failed."
            Else
                SetResult(AppLogResultTypes.Success)
                ls_Result = "The application completed successfully."
            End If
            Result = ls_Result
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

End Class
