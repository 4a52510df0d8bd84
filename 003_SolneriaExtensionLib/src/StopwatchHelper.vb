''' <summary>
''' Pairs a caller-given description with a stopwatch that starts in the constructor, so timing
''' covers everything from creation onward; the exposed stopwatch can be stopped or reset by
''' callers.
''' </summary>
Public Class StopwatchHelper

    Private _Description As String
    Private _Stopwatch As Stopwatch

    Public ReadOnly Property Stopwatch As Stopwatch
        Get
            Return Me._Stopwatch
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return Me._Description
        End Get
    End Property

    ''' <summary>
    ''' The stopwatch keeps running unless stopped, so each read formats a later elapsed time.
    ''' </summary>
    Public ReadOnly Property ElapsedTimeAsHHMMSSMS As String
        Get
            Return Me._Stopwatch.Elapsed.xToStringHHMMSSMS
        End Get
    End Property

    Public Sub New(ByVal pv_Description)
        Me._Description = pv_Description
        Me._Stopwatch = New Stopwatch
        Me._Stopwatch.Start()
    End Sub

End Class
