Imports Solneria.ExtensionLib

Public Enum TestModes
  Off
  Fast
End Enum

''' <summary>
''' The four public fields are what the CGeneric tests read and write. Positional loads and the
''' values log follow their declared order: Name, Port, Enabled, Mode.
''' </summary>
Public Class TestSettings
  Inherits CGeneric(Of TestSettings)
  Public Name As String
  Public Port As Integer
  Public Enabled As Boolean
  Public Mode As TestModes
End Class

Public Class CGenericTests
  ''' <summary>
  ''' Checks all four fields in one call, so each stage below can be compared with the values it
  ''' should leave.
  ''' </summary>
  Private Shared Sub AssertValues(pv_S As TestSettings, pv_Name As String, pv_Port As Integer, pv_Enabled As Boolean, pv_Mode As TestModes)
    Assert.Equal(pv_Name, pv_S.Name)
    Assert.Equal(pv_Port, pv_S.Port)
    Assert.Equal(pv_Enabled, pv_S.Enabled)
    Assert.Equal(pv_Mode, pv_S.Mode)
  End Sub

  <Fact>
  Public Sub E8_SettingsObject()
    Dim lv_Xml As String = Path.GetTempFileName
    Try
      ' The element names differ in case from the fields, a comment sits among them, and Other
      ' matches no field. The expected values show names matched regardless of case, the extra
      ' nodes skipped and y read as True.
      File.WriteAllText(lv_Xml, "<Settings><!-- c --><NAME>srv</NAME><port>8080</port><Enabled>y</Enabled><Mode>Fast</Mode><Other>1</Other></Settings>")
      AssertValues(DirectCast(CGeneric(Of TestSettings).CreateFromXmlFile(lv_Xml), TestSettings), "srv", 8080, True, TestModes.Fast)
    Finally
      File.Delete(lv_Xml)
    End Try
    ' Values pair with names by position: cli to Name, 81 to Port, N to Enabled as False, and 1 to
    ' Mode. The 1 gives TestModes.Fast, because Off and Fast take the enum values 0 and 1.
    Dim lv_Args As CmdLineArgs = CmdLineArgs.GetFromDelimitedString("cli|81|N|1", "name|port|enabled|mode", "|"c)
    Dim lv_S As TestSettings = DirectCast(CGeneric(Of TestSettings).CreateFromCmdLine(lv_Args), TestSettings)
    AssertValues(lv_S, "cli", 81, False, TestModes.Fast)
    ' Loads into the same instance by field order, so the four tokens replace every value that
    ' came from the command line.
    lv_S.LoadFromOrderedDelimitedString("ord,82,True,Off", ","c)
    AssertValues(lv_S, "ord", 82, True, TestModes.Off)
    ' Clone must give a separate object with equal values, while CopyTo writes into an instance
    ' the caller already holds.
    Dim lv_Clone As TestSettings = lv_S.Clone
    Assert.NotSame(lv_S, lv_Clone)
    AssertValues(lv_Clone, "ord", 82, True, TestModes.Off)
    Dim lv_Target As New TestSettings
    lv_S.CopyTo(lv_Target)
    AssertValues(lv_Target, "ord", 82, True, TestModes.Off)
    ' The short form has one [Field]: value line per field, and each line ends in a newline, the
    ' last one included.
    Assert.Equal("[Name]: ord" & Environment.NewLine & "[Port]: 82" & Environment.NewLine & "[Enabled]: True" & Environment.NewLine &
                 "[Mode]: Off" & Environment.NewLine, lv_S.GetValuesLog(True))
    ' Each field becomes a column of the field's own type, which is why Port is typed Integer.
    Dim lv_DT As DataTable = CGeneric(Of TestSettings).CreateDataTable
    Assert.Equal(GetType(Integer), lv_DT.Columns("Port").DataType)
    lv_S.AddToDataTable(lv_DT)
    lv_Clone.Port = 83
    lv_Clone.AddToDataTable(lv_DT)
    Assert.Equal({82, 83}, lv_DT.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Port"))))
    ' Rows follow the order of the AddToDataTable calls, and an added row is left Unchanged rather
    ' than Added.
    Assert.Equal(DataRowState.Unchanged, lv_DT.Rows(1).RowState)
    Dim lv_Names As New DataTable
    lv_Names.Columns.Add("NAME")
    lv_Names.Columns.Add("Unknown")
    ' The row names only Name, in another case, plus an unknown column. So only Name is filled,
    ' and Port, Enabled and Mode keep 0, False and Off.
    Dim lv_FromRow As TestSettings = CGeneric(Of TestSettings).CreateFromDatarow(lv_Names.Rows.Add("row", "x"))
    AssertValues(lv_FromRow, "row", 0, False, TestModes.Off)
  End Sub

  <Fact>
  Public Sub E8_ValuesLog_LongFormAndNothingField()
    Dim lv_Log As String = New TestSettings With {.Port = 5}.GetValuesLog
    ' StringSplitOptions.None keeps empty lines, so the indexes match the real log lines: title,
    ' rule, header, an unchecked line, the fields at 4 to 7 and the closing rule at 8.
    Dim lv_Lines() As String = lv_Log.Split({Environment.NewLine}, StringSplitOptions.None)
    Assert.Equal("Values for: Solneria.Tests.TestSettings", lv_Lines(0))
    Assert.Equal(New String("="c, 180), lv_Lines(1))
    Assert.Equal(String.Format("{0,-50} {1,-50} {2}", "Member Name", "Type", "Value"), lv_Lines(2))
    Assert.Equal(String.Format("{0,-50} {1,-50} {2}", "Name", "System.String", "<unknown>"), lv_Lines(4))
    Assert.Equal(String.Format("{0,-50} {1,-50} {2}", "Port", "System.Int32", "5"), lv_Lines(5))
    Assert.Equal(New String("="c, 180), lv_Lines(8))
  End Sub

  <Fact>
  Public Sub E8_TypeConversionAndTokenCount()
    Dim lv_S As New TestSettings
    ' Enabled is set True before each load, so the assertion proves the load wrote False for both
    ' n and an empty token.
    For Each lv_Case In {"n", ""}
      lv_S.Enabled = True
      lv_S.LoadFromOrderedDelimitedString("a|1|" & lv_Case & "|Fast", "|"c)
      Assert.False(lv_S.Enabled)
    Next
    lv_S.LoadFromOrderedDelimitedString("a|1|Y|Fast", "|"c)
    Assert.True(lv_S.Enabled)
    Assert.Contains("Expected 4. Found3.", Thrown(Sub() lv_S.LoadFromOrderedDelimitedString("a|1|Y", "|"c)).Message)
    ' The token yes is refused though y works, and enum names match with case, so fast fails where
    ' Fast works. Each message quotes the rejected token.
    Assert.Contains("pv_StringValue]: yes", Thrown(Sub() lv_S.LoadFromOrderedDelimitedString("a|1|yes|Off", "|"c)).Message)
    Assert.Contains("pv_StringValue]: fast", Thrown(Sub() lv_S.LoadFromOrderedDelimitedString("a|1|Y|fast", "|"c)).Message)
    Assert.Contains("pv_StringValue]: x", Thrown(Sub() lv_S.LoadFromOrderedDelimitedString("a|x|Y|Off", "|"c)).Message)
    Assert.Contains("pv_Filepath does not exist.", Thrown(Sub() lv_S.LoadFromXmlFilepath(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString))).Message)
  End Sub

  <Fact>
  Public Sub E9_UserAcceptsValuesPrompt()
    Dim lv_S As New TestSettings With {.Name = "shown"}
    Dim lv_Text As String = ""
    ' The callback records the prompt's caption and answers Yes, so the prompt returns True and
    ' its caption is the text passed in.
    Using lv_Timer As Timer = OnModal(New List(Of String), Sub(f)
                                                             lv_Text = f.Text
                                                             f.DialogResult = DialogResult.Yes
                                                           End Sub)
      Assert.True(lv_S.UserAcceptsValuesPrompt("Accept?"))
    End Using
    Assert.Equal("Accept?", lv_Text)
    ' With no callback answering Yes, the prompt returns False.
    Using lv_Timer As Timer = OnModal(New List(Of String))
      Assert.False(lv_S.UserAcceptsValuesPrompt("Accept?"))
    End Using
  End Sub

  <Fact>
  Public Sub E10_CommandLineArguments()
    ' The array is the program path, then one delimited argument. CmdLine joins the elements with
    ' a space, and the argument splits on the delimiter and pairs with the names by position.
    Dim lv_Args As New CmdLineArgs({"prog.exe", "1|2"}, "a|b", "|"c)
    Assert.Equal("prog.exe 1|2", lv_Args.CmdLine)
    Assert.Equal({"a=1", "b=2"}, lv_Args.Arguments.Select(Function(a) a.Name & "=" & a.Value))
    Dim lv_FromText As CmdLineArgs = CmdLineArgs.GetFromDelimitedString("x;y", "a;b", ";"c)
    Assert.Equal("x;y", lv_FromText.CmdLine)
    Assert.Equal({"a=x", "b=y"}, lv_FromText.Arguments.Select(Function(a) a.Name & "=" & a.Value))
  End Sub

  <Fact>
  Public Sub E10_CountChecksAndOptionalEmpty()
    Assert.Contains("Expected 3. Received2.", Thrown(Sub() CmdLineArgs.GetFromDelimitedString("1|2", "a|b|c", "|"c)).Message)
    ' A third array element means the command line held a space, which is refused. Call with
    ' ToString only lets the constructor run as a statement inside the lambda.
    Assert.Contains("Delimited arguments cannot have spaces.", Thrown(Sub() Call New CmdLineArgs({"p", "1|2", "3"}, "a|b", "|"c).ToString()).Message)
    Assert.Contains("not specified as optional", Thrown(Sub() CmdLineArgs.GetFromDelimitedString(" ", "a|b", "|"c)).Message)
    ' The trailing True, with only the program path given, sets SkipCmdLineArgs and leaves every
    ' named argument with an empty value.
    Dim lv_Skip As New CmdLineArgs({"prog.exe"}, "a|b", "|"c, True)
    Assert.True(lv_Skip.SkipCmdLineArgs)
    Assert.Equal({"a=", "b="}, lv_Skip.Arguments.Select(Function(a) a.Name & "=" & a.Value))
  End Sub
End Class
