Imports Solneria.ExtensionLib

''' <summary>
''' xUnit builds a new instance for each test and calls Dispose after it, so each test gets its own
''' empty temp folder and never sees another test's files.
''' </summary>
Public Class PubLibTests
  Implements IDisposable
  Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath, "publib_" & Guid.NewGuid.ToString("N"))

  Public Sub New()
    Directory.CreateDirectory(m_Dir)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    If Directory.Exists(m_Dir) Then Directory.Delete(m_Dir, True)
  End Sub

  ''' <summary>
  ''' Creates any missing parent folders first, so a nested relative path such as tree/a/b/noext can
  ''' be written in one call; returns the full path.
  ''' </summary>
  Private Function NewFile(pv_RelPath As String, Optional pv_Text As String = "x") As String
    Dim lv_Path As String = Path.Combine(m_Dir, pv_RelPath)
    Directory.CreateDirectory(Path.GetDirectoryName(lv_Path))
    File.WriteAllText(lv_Path, pv_Text)
    Return lv_Path
  End Function

  <Fact>
  Public Sub E11_FileHelpers()
    Dim lv_Src As String = NewFile("src.txt", "new")
    Dim lv_Dest As String = NewFile("dest.txt", "old")
    ' The destination is read-only, so the move must replace a read-only file; afterwards the
    ' source is gone and the destination holds the source's text.
    File.SetAttributes(lv_Dest, FileAttributes.ReadOnly)
    PubLib.MoveFilepath(lv_Src, lv_Dest)
    Assert.False(File.Exists(lv_Src))
    Assert.Equal("new", File.ReadAllText(lv_Dest))
    Dim lv_Renamed As String = Path.Combine(m_Dir, "renamed.txt")
    PubLib.RenameFilepath(lv_Dest, lv_Renamed)
    Assert.False(File.Exists(lv_Dest))
    Assert.Equal("new", File.ReadAllText(lv_Renamed))
    File.SetAttributes(lv_Renamed, FileAttributes.ReadOnly)
    ' With True, a read-only file is still deleted, and a second call on the now-missing file must
    ' pass without an exception.
    PubLib.DeleteFilepath(lv_Renamed, True)
    Assert.False(File.Exists(lv_Renamed))
    PubLib.DeleteFilepath(lv_Renamed, True)
    Dim lv_Tree As String = Path.Combine(m_Dir, "tree")
    NewFile("tree/a/b/noext")
    NewFile("tree/c.txt")
    ' The whole tree goes, including a file two levels down and a file without an extension.
    PubLib.DeleteFolderpath(lv_Tree, True, False)
    Assert.False(Directory.Exists(lv_Tree))
    ' Both the slash and the NUL character are dropped, so "a/b", NUL, "c" becomes "abc".
    Assert.Equal("abc", PubLib.CleanStringForFilepath("a/b" & ChrW(0) & "c"))
    Assert.Equal(Path.Combine(m_Dir, "f.txt"), PubLib.CombineFolderpathAndFilename(m_Dir, "f.txt"))
  End Sub

  <Fact>
  Public Sub E11_DeleteFolderpath_OnlyIfEmpty_CountsFilesAtEveryDepth()
    Dim lv_Full As String = Path.Combine(m_Dir, "full")
    NewFile("full/sub/deep.txt")
    ' With the third argument True the folder is kept, because a file two levels down still
    ' counts; a folder holding only empty subfolders counts as empty and is removed with them.
    PubLib.DeleteFolderpath(lv_Full, True, True)
    Assert.True(File.Exists(Path.Combine(lv_Full, "sub", "deep.txt")))
    Dim lv_Empty As String = Path.Combine(m_Dir, "empty")
    Directory.CreateDirectory(Path.Combine(lv_Empty, "s1", "s2"))
    PubLib.DeleteFolderpath(lv_Empty, True, True)
    Assert.False(Directory.Exists(lv_Empty))
    ' Once the folder is gone, the same call must fail.
    Assert.NotNull(Thrown(Sub() PubLib.DeleteFolderpath(lv_Empty, True, True)))
  End Sub

  <Fact>
  Public Sub E12_FilePicker()
    Dim lv_Pick As String = NewFile("pick.txt")
    ' The timer from OnModal is set up before the picker opens, because the picker blocks this
    ' thread until a button is pressed; clicking Open accepts the preselected pick.txt, so its
    ' full path comes back, while Cancel below gives an empty string.
    Using lv_Timer As Timer = OnModal(New List(Of String), Sub(f) f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick())
      Assert.Equal(lv_Pick, PubLib.PromptUserWithFilePicker(m_Dir, "pick.txt", "Pick", "Text|*.txt"))
    End Using
    Using lv_Owner As New Form, lv_Timer As Timer = OnModal(New List(Of String), Sub(f) f.Controls.OfType(Of Button).First(Function(b) b.Text = "Cancel").PerformClick())
      Assert.Equal("", PubLib.PromptUserWithFilePicker(m_Dir, "pick.txt", "Pick", "Text|*.txt", lv_Owner))
    End Using
  End Sub

  <Fact>
  Public Sub E13_ExploreToFolderpath_StartsExplorerOnTheFolder()
    Assert.Equal(m_Dir, ExplorerOpened(m_Dir, Sub() PubLib.ExploreToFolderpath(m_Dir)))
    Assert.Contains("No folderpath specified.", Thrown(Sub() PubLib.ExploreToFolderpath(" ")).Message)
    Assert.Contains("Folderpath does not exist", Thrown(Sub() PubLib.ExploreToFolderpath(Path.Combine(m_Dir, "none"))).Message)
  End Sub

  <Fact>
  Public Sub E16_DatabaseValueConversion()
    Assert.Equal(12, PubLib.ObjToInteger("12"))
    Assert.Equal(2.5, PubLib.ObjToDouble(2.5))
    Assert.Equal(1.25D, PubLib.ObjToDecimal(1.25D))
    Assert.Equal("x", PubLib.ObjToString("  x "))
    ' The result is the text "True" or "False"; " N " is trimmed before it is matched.
    Assert.Equal("True", PubLib.ObjStringToBool("Y"))
    Assert.Equal("False", PubLib.ObjStringToBool(" N "))
    ' The date becomes year*10000 + month*100 + day: 2018*10000 + 4*100 + 7 = 20180407.
    Assert.Equal(20180407D, PubLib.ObjDateToDecimal_YYYYMMDD(#4/7/2018#))
    Assert.Equal(1.5D, PubLib.ChkDBNullDecimal(1.5D))
    Assert.Equal(2.0, PubLib.ChkDBNullDbl(2))
    Assert.Equal(5, PubLib.ChkDBNullInt(5))
    Assert.Equal(3, PubLib.ChkDBNullShort(CShort(3)))
    Assert.Equal(#4/7/2018#, PubLib.ChkDBNullDate(#4/7/2018#))
  End Sub

  <Fact>
  Public Sub E16_DBNullAndUnparsableTextTakeTheDefault()
    Dim lv_Null As Object = DBNull.Value
    Assert.Equal(7, PubLib.ObjToInteger(lv_Null, 7))
    ' "12.5" is not whole-number text, so it takes the default just as DBNull does;
    ' whitespace-only text is also treated like DBNull.
    Assert.Equal(7, PubLib.ObjToInteger("12.5", 7))
    Assert.Equal(7.5, PubLib.ObjToDouble(lv_Null, 7.5))
    Assert.Equal(7.5D, PubLib.ObjToDecimal("abc", 7.5D))
    Assert.Equal("dflt", PubLib.ObjToString(lv_Null, "dflt"))
    Assert.Equal("dflt", PubLib.ObjToString("   ", "dflt"))
    Assert.Equal("True", PubLib.ObjStringToBool(lv_Null, "Y"))
    Assert.Equal("False", PubLib.ObjStringToBool(lv_Null))
    ' The ChkDBNull functions take no default: DBNull gives the type's zero, or Date.MinValue for
    ' dates.
    Assert.Equal(0D, PubLib.ChkDBNullDecimal(lv_Null))
    Assert.Equal(0.0, PubLib.ChkDBNullDbl(lv_Null))
    Assert.Equal(0, PubLib.ChkDBNullInt(lv_Null))
    Assert.Equal(0, PubLib.ChkDBNullShort(lv_Null))
    Assert.Equal(Date.MinValue, PubLib.ChkDBNullDate(lv_Null))
  End Sub

  <Fact>
  Public Sub E17_AS400Values()
    ' The last argument counts the implied decimals: 12345 / 10^2 = 123.45.
    Assert.Equal(123.45D, PubLib.ConvertAS400StrToDbl("12345", 2))
    ' A comma-decimal culture gives the same result, so the conversion does not follow the current
    ' culture.
    InCulture("de-DE", Sub() Assert.Equal(-123.4D, PubLib.ConvertAS400StrToDbl("1234}", 2)))
    Assert.Equal(#3/15/2024#, PubLib.ConvertAS400Date("20240315", 8))
    Assert.Equal(#3/15/2024#, PubLib.ConvertAS400Date("031524", 6))
  End Sub

  <Fact>
  Public Sub E17_AS400_SignDigitsAndEmptyText()
    ' A trailing "}" marks the value negative with a last digit of 0: 12340 / 100 = 123.40,
    ' negated.
    Assert.Equal(-123.4D, PubLib.ConvertAS400StrToDbl("1234}", 2))
    ' "J" stands for a negative last digit 1: 1231 / 100 = 12.31, negated; "R" below is a negative
    ' 9 with one decimal, 98799 / 10 = 9879.9.
    Assert.Equal(-12.31D, PubLib.ConvertAS400StrToDbl("123J", 2))
    Assert.Equal(-9879.9D, PubLib.ConvertAS400StrToDbl("9879R", 1))
    Assert.Equal(0D, PubLib.ConvertAS400StrToDbl("   ", 2))
    ' Text ending in a space gives 0, while "123A" with no space raises an exception.
    Assert.Equal(0D, PubLib.ConvertAS400StrToDbl("12A ", 2))
    Assert.NotNull(Thrown(Sub() PubLib.ConvertAS400StrToDbl("123A", 2)))
  End Sub

  <Fact>
  Public Sub E17_AS400_SixDigitDates_CenturyCutoffAndPadding()
    ' Five digits are padded on the left to six and read as MMDDYY: "010503" is January 5 of 2003.
    Assert.Equal(#1/5/2003#, PubLib.ConvertAS400Date("10503", 6))
    ' Two-digit years below the cutoff land in the 2000s and those at or above it in the 1900s;
    ' with a cutoff of 35, year 34 gives 2034 and 35 gives 1935.
    Dim lv_Cutoff As Integer = (Now.Year - 90) Mod 100
    Assert.Equal(2000 + lv_Cutoff - 1, PubLib.ConvertAS400Date($"0101{lv_Cutoff - 1:00}", 6).Year)
    Assert.Equal(1900 + lv_Cutoff, PubLib.ConvertAS400Date($"0101{lv_Cutoff:00}", 6).Year)
    ' A value that forms no date, a length that fits neither format, or month 13 each give
    ' Date.MinValue instead of an exception.
    Assert.Equal(Date.MinValue, PubLib.ConvertAS400Date("0", 6))
    Assert.Equal(Date.MinValue, PubLib.ConvertAS400Date("2024031", 7))
    Assert.Equal(Date.MinValue, PubLib.ConvertAS400Date("20241315", 8))
  End Sub
End Class
