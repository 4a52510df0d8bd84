''' <summary>
''' Closes the modal windows the tests open: a background thread waits until a visible form is
''' open, then runs the given action on that form's UI thread.
''' </summary>
Friend Module ModalHelper
  Public Sub WhenFormOpens(pv_Act As Action(Of Form))
    Dim lv_Thread As New Threading.Thread(
      Sub()
        For i As Integer = 1 To 300
          Threading.Thread.Sleep(50)
          Dim lv_Form As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.IsHandleCreated)
          If lv_Form IsNot Nothing Then
            Threading.Thread.Sleep(200)
            lv_Form.BeginInvoke(Sub() pv_Act(lv_Form))
            Return
          End If
        Next
      End Sub)
    lv_Thread.IsBackground = True
    lv_Thread.Start()
  End Sub

End Module
