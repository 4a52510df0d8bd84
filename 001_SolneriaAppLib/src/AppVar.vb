''' <summary>
''' A name and value that CAppLog puts into the log file name and the e-mail subject.
''' </summary>
Public Class AppVar
    Public Name As String
    Public Value As String

    Public Sub New(pv_Name As String, pv_Value As String)
        Name = pv_Name
        Value = pv_Value
    End Sub

    ''' <summary>
    ''' Name, delimiter and value as one text: ("Run", "2") with "-" gives "Run-2", and an empty name
    ''' gives "-2".
    ''' </summary>
    Default Public ReadOnly Property Item(pv_VarValueDelim As String) As String
        Get
            Return Name & pv_VarValueDelim & Value
        End Get
    End Property
End Class
