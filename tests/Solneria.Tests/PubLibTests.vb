Imports Solneria.ExtensionLib

Public Class PubLibTests
  <Fact>
  Public Sub E12_Scratch()
    Dim lv_Dir As String = Path.Combine(Path.GetTempPath(), "pl_" & Guid.NewGuid.ToString("N"))
    Directory.CreateDirectory(lv_Dir)
    File.WriteAllText(Path.Combine(lv_Dir, "pick.txt"), "x")
    WhenFormOpens(Sub(f)
      Console.WriteLine("FORM " & f.GetType.FullName & " " & f.Text)
      Dim dump As Action(Of Control, String) = Nothing
      dump = Sub(c, ind)
        Console.WriteLine(ind & c.GetType.Name & " [" & c.Text & "] " & c.Name)
        For Each cc As Control In c.Controls : dump(cc, ind & "  ") : Next
      End Sub
      dump(f, "")
      f.Close()
    End Sub)
    Dim r = PubLib.PromptUserWithFilePicker(lv_Dir, "pick.txt", "Pick", "Text|*.txt")
    Console.WriteLine("RESULT [" & r & "]")
  End Sub
  <Fact>
  Public Sub E13_Scratch()
    Dim lv_Dir As String = Path.GetTempPath()
    Environment.SetEnvironmentVariable("EXPLORER_STANDIN_LOG", "/tmp/bx/exp.log")
    PubLib.ExploreToFolderpath(lv_Dir)
    Threading.Thread.Sleep(1000)
    Console.WriteLine("LOG " & File.ReadAllText("/tmp/bx/exp.log"))
  End Sub
End Class
