Imports Solneria.ExtensionLib
Imports XL = Solneria.ExtensionLib.ExtensionLib

Public Class ExtensionLibTests
  <Fact>
  Public Sub E1_ExceptionText()
    ' The outer exception wraps the inner one, and both are actually raised, so each carries a
    ' stack trace.
    Dim lv_Ex As Exception = Thrown(Sub() Throw New Exception("outer", Thrown(Sub() ThrowBoom(1))))
    lv_Ex.Data.Add("key1", "val1")
    ' The info text holds each Data entry as [key]: value, the reason passed in and an ERROR IN
    ' header, and it ends with the outer message.
    Dim lv_Info As String = lv_Ex.xGetExceptionInfo("why")
    Assert.Contains("[key1]: val1", lv_Info)
    Assert.Contains("why", lv_Info)
    Assert.Contains("ERROR IN ", lv_Info)
    Assert.EndsWith("outer", lv_Info)
    Dim lv_Stack As String = lv_Ex.xGetExceptionStackTrace
    Assert.Contains("Stack Trace: ", lv_Stack)
    Assert.EndsWith("Inner Exception: boom", lv_Stack)
    ' The detail is the stack text, a blank line, then the info text without the reason line and
    ' the blank line after it.
    Assert.Equal(lv_Stack & Environment.NewLine & Environment.NewLine & lv_Info.Replace("why" & Environment.NewLine & Environment.NewLine, ""), lv_Ex.xGetExceptionDetail)
  End Sub

  ''' <summary>
  ''' NoInlining keeps ThrowBoom as its own frame, so the exception's target site names it and its
  ''' parameter.
  ''' </summary>
  <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Shared Sub ThrowBoom(pv_X As Integer)
    Throw New InvalidOperationException("boom")
  End Sub

  <Fact>
  Public Sub E1_ExceptionInfo_NamesMethodAndParameters_UnthrownFallsBack()
    Dim lv_Info As String = Thrown(Sub() ThrowBoom(1)).xGetExceptionInfo
    ' The header names the declaring type, the method and each parameter as its name followed by
    ' its type.
    Assert.StartsWith("ERROR IN Solneria.Tests.ExtensionLibTests.ThrowBoom(pv_X System.Int32)", lv_Info)
    ' Never thrown: no target site and no stack trace, so each falls back to what it collected.
    Dim lv_New As New Exception("never thrown")
    Assert.StartsWith("Unexpected error in AppLib.GetExceptionInfo", lv_New.xGetExceptionInfo)
    Assert.StartsWith("Failure while retreiving stack trace: ", lv_New.xGetExceptionStackTrace)
  End Sub

  <Fact>
  Public Sub E2_StringAndValueHelpers()
    ' True matches without case, so .EXE finds .exe and the text before it comes back. With False
    ' nothing matches and the result is empty.
    Assert.Equal("AcctLoader", "AcctLoader.exe.config".xBefore(".EXE", True))
    Assert.Equal("", "AcctLoader.exe.config".xBefore(".EXE", False))
    ' The result follows the last dot. Nothing follows .exe in the next call, so it gives an empty
    ' string.
    Assert.Equal("config", "AcctLoader.exe.config".xAfter(".", False))
    Assert.Equal("", "AcctLoader.exe".xAfter(".exe", False))
    Dim lv_List As String = ""
    ' The list is passed by reference, and True skips a value already present. So the third a is
    ' dropped, and the fourth, passed with False, is added.
    lv_List.xAppendToStringList("a", ",", True)
    lv_List.xAppendToStringList("b", ",", True)
    lv_List.xAppendToStringList("a", ",", True)
    lv_List.xAppendToStringList("a", ",", False)
    Assert.Equal("a,b,a", lv_List)
    Dim lv_Log As String = ""
    ' Each call appends one line plus a newline, formatting the arguments when any are given.
    lv_Log.xLog("one")
    lv_Log.xLog("{0}-{1}", "a", "b")
    Assert.Equal("one" & Environment.NewLine & "a-b" & Environment.NewLine, lv_Log)
    ' Digits are cut, not rounded. 1.23999 kept to two places gives 1.23, and -1.29 kept to one
    ' gives -1.2, cut toward zero.
    Assert.Equal(1.23, (1.23999).xTruncateToSignificantDigits(2))
    Assert.Equal(-1.2, (-1.29).xTruncateToSignificantDigits(1))
    ' True shows Y by default, and the overload takes the words to use instead.
    Assert.Equal("Y", True.xToString)
    Assert.Equal("no", False.xToString(False, "yes", "no"))
    ' The full name matches without case and yields Friday's value 5. The abbreviation matches
    ' nothing and returns the default -1.
    Assert.Equal(5, "friday".xGetEnumVal(Of DayOfWeek)(-1))
    Assert.Equal(-1, "fri".xGetEnumVal(Of DayOfWeek)(-1))
    Dim lv_Got As String = ""
    ' Send passes the text to the delegate; on a Nothing delegate it must do nothing rather than
    ' throw.
    Dim lv_Messenger As PubLib.Messenger = Sub(m) lv_Got = m
    lv_Messenger.Send("hi")
    Assert.Equal("hi", lv_Got)
    lv_Messenger = Nothing
    lv_Messenger.Send("nobody listens")
    ' Names come in declared order, joined by commas with no spaces.
    Assert.Equal("Sunday,Monday,Tuesday,Wednesday,Thursday,Friday,Saturday", PubLib.GetEnumValuesToCommaDelimitedString(Of DayOfWeek)())
  End Sub

  <Fact>
  Public Sub E3_Invoke_RunsOnTheControlsThread()
    Using lv_Form As New Form
      ' Reading Handle creates the window that Invoke needs to reach the form's thread.
      Dim lv_Handle As IntPtr = lv_Form.Handle
      Dim lv_UiThread As Integer = Threading.Thread.CurrentThread.ManagedThreadId
      Dim lv_RanOn As Integer = -1
      ' The call comes from a pool thread, while this thread owns the form. It pumps messages with
      ' DoEvents until the task ends or ten seconds pass, because blocking on the task would leave
      ' the invoked delegate waiting.
      Dim lv_Task As Task = Task.Run(Sub() XL.Invoke(lv_Form, Sub() lv_RanOn = Threading.Thread.CurrentThread.ManagedThreadId))
      Dim lv_Until As Date = Now.AddSeconds(10)
      Do Until lv_Task.IsCompleted OrElse Now > lv_Until
        Application.DoEvents()
        Threading.Thread.Sleep(10)
      Loop
      Assert.True(lv_Task.IsCompleted)
      Assert.Equal(lv_UiThread, lv_RanOn)
      ' Called on the form's own thread, the delegate has run by the time Invoke returns.
      XL.Invoke(lv_Form, Sub() lv_RanOn = 0)
      Assert.Equal(0, lv_RanOn)
    End Using
  End Sub

  ''' <summary>
  ''' Two rows in a DataSet named DS, keyed on Id. AcceptChanges leaves them Unchanged, the state
  ''' the tests start from.
  ''' </summary>
  Private Shared Function People() As DataTable
    Dim lv_DS As New DataSet("DS")
    Dim lv_DT As DataTable = lv_DS.Tables.Add("People")
    lv_DT.Columns.Add("Id", GetType(Integer))
    lv_DT.Columns.Add("Name", GetType(String))
    lv_DT.PrimaryKey = {lv_DT.Columns("Id")}
    lv_DT.Rows.Add(1, "Ann")
    lv_DT.Rows.Add(2, "Bob")
    lv_DT.AcceptChanges()
    Return lv_DT
  End Function

  <Fact>
  Public Sub E4_TablesAsText()
    Dim lv_DT As DataTable = People()
    Dim NL As String = Environment.NewLine
    Assert.Equal("Id,Name", lv_DT.xColumnNames)
    Assert.Equal("Id", lv_DT.xColumnNamesPK)
    ' Only the string column's placeholder is wrapped in the quote character; the number stays
    ' bare.
    Assert.Equal("{0},'{1}'", lv_DT.xColumnsFormatString("'"c))
    Assert.Equal("""Id"",""Name""", lv_DT.xRowHeaderToText(","c, """"c))
    Assert.Equal("1,'Ann'" & NL & "2,'Bob'" & NL, lv_DT.xRowsToText("'"c))
    ' The header quotes each name and joins them with the separator, and each row is written
    ' through the given format string.
    Assert.Equal("'Id';'Name'" & NL & "1:Ann" & NL & "2:Bob" & NL, lv_DT.xTableToText(";"c, "'"c, "{0}:{1}"))
    Assert.Equal("[DS].People", lv_DT.xTableAndDataSetName)
    ' Id is right-aligned in ten characters, and Name is padded to four, the width of its header.
    Dim lv_Rows As String = "        Id Name" & NL & "         1 Ann " & NL & "         2 Bob " & NL
    Assert.Equal(lv_Rows, lv_DT.xLogRows)
    Assert.StartsWith("SqlColumnsPK: Id" & NL & "SchemaInfo" & NL, lv_DT.xLogSchema)
    ' The table name and the extra text come first, then the schema and the rows as the two flags
    ' ask.
    Dim lv_Log As String = lv_DT.xLog("extra", True, True)
    Assert.StartsWith("[DS].People" & NL & "extra" & NL & "SqlColumnsPK: Id", lv_Log)
    Assert.EndsWith(lv_Rows, lv_Log)
    ' The first flag adds the schema and the second the rows. With rows alone, the text is the
    ' name, the rows and a blank line.
    Assert.Equal("[DS].People" & NL & lv_Rows & NL, lv_DT.DataSet.xToText(False, True, False))
    Dim lv_File As String = Path.GetTempFileName
    Try
      lv_DT.DataSet.xLogToFilepath(lv_File, True, False, False)
      Assert.Equal("[DS].People" & NL & lv_DT.xLogSchema & NL & NL, File.ReadAllText(lv_File))
    Finally
      File.Delete(lv_File)
    End Try
    ' A nullable Integer property becomes an Integer column, and Nothing is stored as DBNull.
    Dim lv_Linq As DataTable = {New With {.A = 1, .B = CType(Nothing, Integer?)}}.xLinqToDataTable("L")
    Assert.Equal(GetType(Integer), lv_Linq.Columns("B").DataType)
    Assert.Equal(DBNull.Value, lv_Linq.Rows(0)("B"))
  End Sub

  <Fact>
  Public Sub E4_LogRows_ShowsRowStatesAndOriginalsOfDeletedRows()
    Dim lv_DT As DataTable = People()
    ' The edit, the delete and the add leave one row in each of the Modified, Deleted and Added
    ' states.
    lv_DT.Rows(0)("Name") = "Al" & vbCrLf
    lv_DT.Rows(1).Delete()
    lv_DT.Rows.Add(3, "Cy")
    Dim NL As String = Environment.NewLine
    ' With the state column on, the deleted row shows its original values, and the line break in
    ' the edited value does not split its log line.
    Assert.Equal("RowState          Id Name" & NL & "Modified           1 Al  " & NL & "Deleted            2 Bob " & NL &
                 "Added              3 Cy  " & NL, lv_DT.xLogRows(True))
    ' Row text leaves out the deleted row and keeps the line break as it is.
    Assert.Equal("1,'Al" & vbCrLf & "'" & NL & "3,'Cy'" & NL, lv_DT.xRowsToText("'"c))
    ' A Guid column has no format string, so it throws.
    Assert.Contains("No code path for system type: System.Guid", Thrown(Sub() lv_DT.Columns.Add("G", GetType(Guid)).xFormatString(2, "'"c)).Message)
  End Sub

  <Fact>
  Public Sub E5_TableCopyMergeCloneLookup()
    Dim lv_DT As DataTable = People()
    ' Keeps only Name, filters to Id > 1, sorts by Name and names the result T.
    Dim lv_T As DataTable = lv_DT.xToTable("T", {"Name"}, "Id > 1", "Name", True)
    Assert.Equal("T", lv_T.TableName)
    Assert.Equal("Bob", lv_T.Rows.Cast(Of DataRow).Single()("Name"))
    Dim lv_Other As DataTable = People()
    lv_Other.Rows(0)("Name") = " Cy "
    ' Merging on Name trims values and keeps one row per name. The other table adds only its
    ' trimmed new name, which makes three rows.
    Dim lv_M As DataTable = lv_DT.xToTableMerge(lv_Other, {"Name"}, {"Name"}, "M", "Name", True)
    Assert.Equal({"Ann", "Bob", "Cy"}, lv_M.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).OrderBy(Function(s) s))
    ' A null in a typed column stays null.
    Dim lv_Qty As New DataTable("Q")
    lv_Qty.Columns.Add("Qty", GetType(Integer)).AllowDBNull = True
    lv_Qty.Rows.Add(DBNull.Value)
    ' Merging the table with itself appends a second copy, and row 1 is that copy.
    Assert.Equal(DBNull.Value, lv_Qty.xToTableMerge(lv_Qty, {"Qty"}, {"Qty"}, "QM", "Qty", False).Rows(1)("Qty"))
    ' This overload merges by primary key, so both ids take the other table's values, untrimmed.
    Dim lv_P As DataTable = lv_DT.xToTableMerge(lv_Other, "P", False)
    Assert.Equal("P", lv_P.TableName)
    Assert.Equal({" Cy ", "Bob"}, lv_P.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
    Dim lv_C As DataTable = lv_DT.xCloneWithData("C", "Id = 2", "")
    Assert.Equal("C", lv_C.TableName)
    Assert.Equal("Bob", lv_C.Rows(0)("Name"))
    Assert.Equal("Bob", lv_DT.xGetDataTableLookupValue("Name", "Id = 2", True))
    lv_C.Clear()
    ' After Clear, xCopyRows fills the clone with both rows. xCopyRowsFrom with True empties it
    ' first, leaving only the filtered row.
    lv_DT.xCopyRows(lv_C)
    Assert.Equal(2, lv_C.Rows.Count)
    lv_C.xCopyRowsFrom(lv_DT, "Id = 1", "", True)
    Assert.Equal("Ann", lv_C.Rows.Cast(Of DataRow).Single()("Name"))
    ' Changing the key makes the row Modified. xPkValues and xPkFilterString then use the original
    ' key 1, not 9.
    lv_DT.Rows(0)("Id") = 9
    Assert.Equal(New Object() {1}, lv_DT.Rows(0).xPkValues)
    Assert.Equal("Id = 1", lv_DT.Rows(0).xPkFilterString)
    lv_DT.xOverridePrimaryKey("Name")
    Assert.Equal("Name", lv_DT.xColumnNamesPK)
    lv_DT.AcceptChanges()
    lv_DT.Rows.Add(4, "Di")
    ' Rows are marked Deleted rather than removed. The exception is the row just added, which
    ' ADO.NET removes outright when it is deleted.
    lv_DT.xDeleteAllRows()
    Assert.All(lv_DT.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(DataRowState.Deleted, r.RowState))
    ' Original values come from the last AcceptChanges, which stored key 9, and the filter now
    ' uses Name.
    Assert.Equal(New Object() {9, "Ann"}, lv_DT.Rows(0).xItemArrayOriginal)
    Assert.Equal("Name = 'Ann'", lv_DT.Rows(0).xPkFilterString)
    ' A quote in a key value stays inside the filter's text.
    Dim lv_Quote As DataRow = lv_DT.Rows.Add(3, "O'Neil")
    Assert.Same(lv_Quote, lv_DT.Select(lv_Quote.xPkFilterString).Single())
  End Sub

  <Fact>
  Public Sub E5_Lookup_NoneOrManyRows()
    Dim lv_DT As DataTable = People()
    ' No match gives an empty string when the value is not required and throws when it is. Two
    ' matches throw with the count.
    Assert.Equal("", lv_DT.xGetDataTableLookupValue("Name", "Id = 7", False))
    Assert.Contains("Lookup value not found.", Thrown(Sub() lv_DT.xGetDataTableLookupValue("Name", "Id = 7", True)).Message)
    Assert.Contains("2 rows found.", Thrown(Sub() lv_DT.xGetDataTableLookupValue("Name", "Id > 0", False)).Message)
    ' xPkValues has no path for an Unchanged row, so it throws.
    Assert.Contains("No codepath exists for rowstate: Unchanged", Thrown(Sub() lv_DT.Rows(0).xPkValues()).Message)
  End Sub

  <Fact>
  Public Sub E6_SqlInsertFromRow()
    Dim lv_DT As New DataTable("T")
    lv_DT.Columns.Add("Id", GetType(Integer))
    lv_DT.Columns.Add("Memo", GetType(String))
    lv_DT.Columns.Add("Note", GetType(String))
    lv_DT.Columns.Add("Born", GetType(Date))
    Dim lv_Born As Date = #3/15/2024#
    Dim lv_Row As DataRow = lv_DT.Rows.Add(1, "O'Neil", DBNull.Value, lv_Born)
    ' The first form writes the date between # signs, brackets Memo and leaves out Note because it
    ' is null. Quotes in text are doubled.
    Assert.Equal($"INSERT INTO T (Id,[Memo],Born) VALUES (1,'O''Neil',#{lv_Born}#)", lv_Row.xGetSqlInsertStatement(lv_DT, True, "T"))
    ' The second form quotes the date, brackets no column and uses the table name as given.
    Assert.Equal($"INSERT INTO dbo.T (Id,Memo,Born) VALUES (1,'O''Neil','{lv_Born}')", lv_Row.xGetSqlInsertStatement(lv_DT, False, "dbo.T"))
    ' An integer column has no delimiter, while a string column's placeholder at the given index
    ' is quoted.
    Assert.Equal("", lv_DT.Columns("Id").xSqlDelimiter(True))
    Assert.Equal("'{1}'", lv_DT.Columns("Memo").xFormatString(1, "'"c))
    Dim lv_Nulls As DataRow = lv_DT.Rows.Add(DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)
    ' With every value null there is no column to insert, so it throws.
    Assert.Contains("Cannot build insert statment with all null values.", Thrown(Sub() lv_Nulls.xGetSqlInsertStatement(lv_DT, False, "T")).Message)
    ' Numbers and dates are written the same way whatever the machine's culture.
    Dim lv_Num As New DataTable("N")
    lv_Num.Columns.Add("Rate", GetType(Decimal))
    lv_Num.Columns.Add("Born", GetType(Date))
    lv_Num.Rows.Add(1.5D, lv_Born)
    ' Under de-DE the decimal still uses a point, and the date keeps month first.
    InCulture("de-DE", Sub() Assert.Equal("INSERT INTO N (Rate,Born) VALUES (1.5,'03/15/2024 00:00:00')", lv_Num.Rows(0).xGetSqlInsertStatement(lv_Num, False, "N")))
  End Sub

  <Fact>
  Public Sub E7_Timing()
    Dim lv_Watch As New StopwatchHelper("run")
    Threading.Thread.Sleep(30)
    ' After 30 ms, the elapsed time reads as HH:MM:SS with two digits of hundredths, under ten
    ' seconds.
    Assert.Matches("^00:00:0\d\.\d\d$", lv_Watch.ElapsedTimeAsHHMMSSMS)
    ' Hours, minutes and seconds take two digits each, and 456 ms shows as 45 hundredths.
    Assert.Equal("01:02:03.45", New TimeSpan(0, 1, 2, 3, 456).xToStringHHMMSSMS)
    ' Hundredths are cut, never rounded up into a third digit.
    Assert.Equal("00:00:01.99", TimeSpan.FromMilliseconds(1999).xToStringHHMMSSMS)
  End Sub
End Class
