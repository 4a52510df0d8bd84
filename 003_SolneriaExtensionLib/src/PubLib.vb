Imports System.Data
Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Module PubLib

#Region "File Path Helpers"

    Public Delegate Sub Messenger(pv_Message As String)

    Private Const SHGFI_ICON As Integer = &H100

    ''' <summary>
    ''' Field order and the fixed lengths of 260 and 80 characters must match the Win32 SHFILEINFO
    ''' layout, because the structure is passed by reference to SHGetFileInfo.
    ''' </summary>
    Private Structure SHFILEINFO
        Public IconHandle As IntPtr
        Public IconIndex As Integer
        Public Attributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
        Public DisplayString As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
        Public TypeName As String
    End Structure

    ''' <summary>
    ''' Declare Auto picks the ANSI or Unicode entry point, which matches the ByValTStr string
    ''' fields.
    ''' </summary>
    Private Declare Auto Function SHGetFileInfo Lib "Shell32.dll" ( _
        ByVal path As String, _
        ByVal attributes As Integer, _
        ByRef info As SHFILEINFO, _
        ByVal infoSize As Integer, _
        ByVal flags As Integer) As IntPtr

    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Prompt user with an open file dialog.
    ''' </summary>
    ''' <param name="pv_InitialDirectory"></param>
    ''' <param name="pv_FileName"></param>
    ''' <param name="pv_Title"></param>
    ''' <param name="pv_Filter"></param>
    ''' <param name="pv_ParentForm">[Optional]</param>
    ''' <returns>
    ''' [Selected File Path] = Success + User selected a file.
    ''' [Empty String] = User cancelled or no file selected.
    ''' </returns>
    ''' <remarks>2018.08.02</remarks>
    Public Function PromptUserWithFilePicker(ByVal pv_InitialDirectory As String, _
                                             ByVal pv_FileName As String, _
                                             ByVal pv_Title As String, _
                                             ByVal pv_Filter As String, _
                                             Optional ByVal pv_ParentForm As Form = Nothing) As String
        Dim retStr As String = ""
        Try
            '-All functionality wrapped in an 
            '-IO Disposable, in order to 
            '-Auto-Release of IO Resources.
            Dim retDlgResult As DialogResult = DialogResult.None
            Using dialog As New OpenFileDialog
                With dialog
                    .InitialDirectory = pv_InitialDirectory
                    .FileName = pv_FileName
                    .Title = pv_Title
                    .Filter = pv_Filter
                    ' Multiselect is off, so FileName holds exactly one path.
                    .Multiselect = False
                    If pv_ParentForm Is Nothing Then
                        retDlgResult = .ShowDialog
                    Else
                        ' Passing the parent form makes the dialog modal to that form.
                        retDlgResult = .ShowDialog(pv_ParentForm)
                    End If
                    '-If user clicks [Cancel],
                    '-then return empty string.
                    Select Case retDlgResult
                        Case DialogResult.OK
                            retStr = .FileName
                        ' Any result other than OK, including closing the dialog, returns an empty
                        ' string.
                        Case Else
                            retStr = ""
                    End Select
                End With
            End Using
        Catch ex As Exception
            ' Every method here adds its arguments to ex.Data and then throws a new plain
            ' Exception whose message is built by xGetExceptionInfo. Callers therefore see
            ' Exception, never the original exception type, and cannot catch by that type.
            ex.Data.Add("pv_InitialDirectory", pv_InitialDirectory)
            ex.Data.Add("pv_FileName", pv_FileName)
            ex.Data.Add("pv_Title", pv_Title)
            ex.Data.Add("pv_Filter", pv_Filter)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return retStr
    End Function

    ''' <summary>
    ''' Takes folderpath in and launchs Windows Explorer to that location.
    ''' </summary>
    ''' <param name="pv_Folderpath"></param>
    ''' <remarks></remarks>
    Public Sub ExploreToFolderpath(ByVal pv_Folderpath As String)
        Try
            Dim retMsg As String = ""
            ' The ArgumentException below is thrown inside the Try, so callers receive it wrapped
            ' in a plain Exception.
            If String.IsNullOrWhiteSpace(pv_Folderpath) Then
                retMsg = "No folderpath specified."
            ElseIf Not IO.Directory.Exists(pv_Folderpath) Then
                retMsg = String.Format("Folderpath does not exist: [{0}].", pv_Folderpath)
            End If
            If Not String.IsNullOrWhiteSpace(retMsg) Then
                Throw New ArgumentException(retMsg)
            End If
            Process.Start("explorer.exe", pv_Folderpath)
        Catch ex As Exception
            ex.Data.Add("pv_Folderpath", pv_Folderpath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Extract icon from EXE file.
    ''' </summary>
    ''' <param name="pv_ExeFilepath"></param>
    ''' <returns>Icon on success; Nothing on failure.</returns>
    ''' <remarks>http://stackoverflow.com/questions/7913951/create-a-icon-from-an-exe</remarks>
    Public Function GetShellIcon(ByVal pv_ExeFilepath As String) As Icon
        Dim retIco As Icon = Nothing
        Dim lvFileInfo As SHFILEINFO
        Try
            '-Prepare data structure.
            lvFileInfo = New SHFILEINFO
            '-Get the file icon.
            Dim hImg As IntPtr = SHGetFileInfo( _
                path:=pv_ExeFilepath, _
                attributes:=0, _
                info:=lvFileInfo, _
                infoSize:=Marshal.SizeOf(lvFileInfo), _
                flags:=SHGFI_ICON)
            ' SHGetFileInfo returns zero on failure. With SHGFI_ICON, the icon handle is written
            ' to IconHandle.
            If (hImg = IntPtr.Zero) Then
                Throw New ApplicationException( _
                    "Could not retrieve icon")
            End If

            '-Use reflection to call the non-public Icon constructor.
            Dim constructor As ConstructorInfo
            ' Icon has no public constructor taking a handle, so the non-public one is looked up
            ' by its single IntPtr parameter.
            Dim parameters As Type() = {GetType(IntPtr)}
            constructor = GetType(Icon).GetConstructor( _
                Reflection.BindingFlags.NonPublic Or _
                Reflection.BindingFlags.Instance, _
                Nothing, _
                parameters, _
                Nothing)
            '-Create the icon from the handle.
            Dim invokeParams As [Object]() = {lvFileInfo.IconHandle}
            Dim output As Icon = DirectCast(constructor.Invoke(invokeParams), Icon)
            '-The copy owns its own handle, so the shell's icon handle is released.
            retIco = DirectCast(output.Clone(), Icon)
            DestroyIcon(lvFileInfo.IconHandle)
        Catch ex As Exception
            ex.Data.Add("pv_ExeFilepath", pv_ExeFilepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return retIco
    End Function

    ''' <summary>
    ''' Delete the given filepath.
    ''' </summary>
    ''' <param name="pv_Filepath"></param>
    ''' <param name="pv_DeleteReadOnly"></param>
    ''' <remarks>2018.06.26</remarks>
    Public Sub DeleteFilepath(ByVal pv_Filepath As String, ByVal pv_DeleteReadOnly As Boolean)
        Dim fi As IO.FileInfo
        Try
            '-Does file exist?
            If Not IO.File.Exists(pv_Filepath) Then Return
            ' A missing file has already returned above, so deleting a path that does not exist is
            ' not an error.
            fi = New IO.FileInfo(pv_Filepath)
            '-Is file Read Only?
            If pv_DeleteReadOnly Then
                '-File is read-only...toggle the read-only bit.
                If (fi.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                    ' File.Delete refuses read-only files, so the bit is cleared first. Xor runs
                    ' only when the bit is set, so it always clears it and never sets it. With
                    ' pv_DeleteReadOnly False, a read-only file makes the delete throw.
                    fi.Attributes = fi.Attributes Xor IO.FileAttributes.ReadOnly
                End If
            End If
            IO.File.Delete(pv_Filepath)
        Catch ex As Exception
            ex.Data.Add("pv_Filepath", pv_Filepath)
            ex.Data.Add("pv_DeleteReadOnly", pv_DeleteReadOnly.ToString)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        Finally
            fi = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Delete the given folderpath and all sub-folders 
    ''' and all sub-files below the given folder.
    ''' </summary>
    ''' <param name="pv_Folderpath"></param>
    ''' <param name="pv_DeleteReadOnly"></param>
    ''' <param name="pv_DeleteOnlyIfEmpty"></param>
    ''' <remarks>2018.06.26</remarks>
    Public Sub DeleteFolderpath(ByVal pv_Folderpath As String, _
                                ByVal pv_DeleteReadOnly As Boolean, _
                                ByVal pv_DeleteOnlyIfEmpty As Boolean)
        ' A missing folder makes GetFiles throw, unlike DeleteFilepath, which returns silently for
        ' a missing file.
        Dim lvFiles() As String
        Try
            '-Get all files below the given path.
            lvFiles = IO.Directory.GetFiles(pv_Folderpath, "*.*", IO.SearchOption.AllDirectories)
            ' The check counts files at every depth. A tree holding only empty sub-folders still
            ' counts as empty and is deleted.
            If pv_DeleteOnlyIfEmpty And lvFiles.Length > 0 Then Return

            '-Delete every file that we found.
            Dim lvFilePath As String
            For Each lvFilePath In lvFiles
                DeleteFilepath(lvFilePath, pv_DeleteReadOnly)
            Next

            '-Delete every sub-folder that we found, deepest first.
            Dim lvFolder As String
            ' A sub-folder's path is always longer than its parent's, so sorting by length
            ' descending deletes children before parents. Directory.Delete without recursion
            ' throws on a non-empty folder.
            For Each lvFolder In IO.Directory.GetDirectories(pv_Folderpath, "*.*", IO.SearchOption.AllDirectories).OrderByDescending(Function(lvDir) lvDir.Length)
                IO.Directory.Delete(lvFolder)
            Next

            '-Delete the given folder directory now that it is empty.
            IO.Directory.Delete(pv_Folderpath)
        Catch ex As Exception
            ex.Data.Add("pv_Folderpath", pv_Folderpath)
            ex.Data.Add("pv_DeleteReadOnly", pv_DeleteReadOnly.ToString)
            ex.Data.Add("pv_DeleteOnlyIfEmpty", pv_DeleteOnlyIfEmpty.ToString)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Move a file from a source filepath
    ''' to a destination filepath.
    ''' </summary>
    ''' <param name="pv_FilepathSource"></param>
    ''' <param name="pv_FilepathDest"></param>
    ''' <remarks>2018.06.26</remarks>
    Public Sub MoveFilepath(ByVal pv_FilepathSource As String, ByVal pv_FilepathDest As String)
        ' File.Move throws when the destination exists, so any existing destination is deleted
        ' first, read-only included.
        Try
            '-Need to delete the destination file.
            DeleteFilepath(pv_FilepathDest, True)
            '-Move the source file into the destination file.
            IO.File.Move(pv_FilepathSource, pv_FilepathDest)
            '-Did the destination file get moved over?
            If Not IO.File.Exists(pv_FilepathDest) Then
                Throw New Exception("Destination file does not exist.")
            End If
        Catch ex As Exception
            ex.Data.Add("pv_FilepathSource", pv_FilepathSource)
            ex.Data.Add("pv_FilepathDest", pv_FilepathDest)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Move source filepath to destination
    ''' filepath then delete source filepath.
    ''' </summary>
    ''' <param name="pv_FilepathSource"></param>
    ''' <param name="pv_FilepathDest"></param>
    ''' <remarks>2018.06.26</remarks>
    Public Sub RenameFilepath(ByVal pv_FilepathSource As String, ByVal pv_FilepathDest As String)
        ' After a successful move the source no longer exists, so the following DeleteFilepath
        ' returns at its existence check.
        Try
            '-Move source filepath to destination filepath.
            MoveFilepath(pv_FilepathSource, pv_FilepathDest)
            '-Delete the old source filepath.
            DeleteFilepath(pv_FilepathSource, True)
        Catch ex As Exception
            ex.Data.Add("pv_FilepathSource", pv_FilepathSource)
            ex.Data.Add("pv_FilepathDest", pv_FilepathDest)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Returns a string of the given enumerated Type 
    ''' to a comma delimited string of the enum names.
    ''' </summary>
    ''' <typeparam name="EnumType">This should be an Enum Type.</typeparam>
    ''' <returns>String of names of the enum type.</returns>
    ''' <remarks>http://stackoverflow.com/questions/972307/how-can-i-loop-through-all-enum-values-in-c</remarks>
    Public Function GetEnumValuesToCommaDelimitedString(Of EnumType)() As String
        ' Names come in the order Enum.GetNames returns them, sorted by underlying value. A type
        ' argument that is not an enum throws.
        Return [String].Join(",", System.Enum.GetNames(GetType(EnumType)))
    End Function

    ''' <summary>
    ''' Remove invalid characters from string to be used for a filepath.
    ''' </summary>
    ''' <param name="pv_StringToClean"></param>
    ''' <returns></returns>
    ''' <remarks>http://stackoverflow.com/questions/309485/c-sharp-sanitize-file-name</remarks>
    Public Function CleanStringForFilepath(ByVal pv_StringToClean As String) As String
        Dim rgx As System.Text.RegularExpressions.Regex
        Dim retStr As String = ""
        Try
            ' Every character from GetInvalidFileNameChars is escaped into one character class and
            ' removed, not replaced. Path separators are among them, so "a/b:c" becomes "abc".
            Dim regexSearch = Regex.Escape(New String(IO.Path.GetInvalidFileNameChars()))
            rgx = New System.Text.RegularExpressions.Regex(String.Format("[{0}]", regexSearch), _
                System.Text.RegularExpressions.RegexOptions.Compiled)
            retStr = rgx.Replace(pv_StringToClean, "")
        Catch ex As Exception
            ex.Data.Add("pv_StringToClean", pv_StringToClean)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return retStr
    End Function

    ''' <summary>
    ''' Combine a folderpath and filename into a full filepath.
    ''' </summary>
    ''' <param name="pv_Folderpath"></param>
    ''' <param name="pv_Filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CombineFolderpathAndFilename(ByVal pv_Folderpath As String, ByVal pv_Filename As String) As String
        Dim retStr As String = ""
        Try
            ' Path.Combine returns pv_Filename alone when it is rooted, so "C:\Data" with
            ' "D:\x.txt" gives "D:\x.txt".
            retStr = IO.Path.Combine(pv_Folderpath, pv_Filename)
        Catch ex As Exception
            ex.Data.Add("pv_Folderpath", pv_Folderpath)
            ex.Data.Add("pv_Filename", pv_Filename)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return retStr
    End Function

#End Region

#Region "DB Execute"

    ''' <summary>
    ''' [Usage]
    '''     Dim lvConnString As String = String.Format("Provider={0};Data Source={1};", "Microsoft.Jet.OLEDB.4.0", "C:\Data\Sample.accde")
    '''     Const _c_PageName As String = "Office 365"
    '''     Dim lvInsertStmntCmd As String = String.Format("UPDATE Links SET Page = '" + _c_PageName + "' WHERE Page IS Null", _c_PageName)
    '''     '
    '''     '-Insert rows on JET via OLEDB Connection.
    '''     Dim lvRowCount As Integer = xExecuteOLEDBCmd(lvConnString, lvInsertStmntCmd, False, New TimeSpan(0, 5, 0))
    ''' [Output]
    '''     Query OK, 383 rows affected
    ''' </summary>
    ''' <param name="pv_ConnString">Provider=Microsoft.Jet.OLEDB.4.0;Data Source=yourDBfilePath;</param>
    ''' <param name="pv_Sql"></param>
    ''' <param name="pv_IsScalar"></param>
    ''' <param name="pv_Timeout"></param>
    ''' <remarks>2018.06.24</remarks>
    Public Sub ExecuteOledbCmd(ByVal pv_ConnString As String, ByVal pv_Sql As String, ByVal pv_IsScalar As Boolean, ByVal pv_Timeout As TimeSpan, Optional ByRef pv_ScalarResultOrRowsAffected As String = "")
        Try
            Dim lvRowsAffected As Object
            Using conn = New System.Data.OleDb.OleDbConnection
                '-Open Connection.
                conn.ConnectionString = pv_ConnString
                conn.Open()
                '-Define command.
                Using cmd As New System.Data.OleDb.OleDbCommand(pv_Sql, conn)
                    ' CommandTimeout takes whole seconds, so CInt rounds the TimeSpan. Five
                    ' minutes gives 300, and a zero TimeSpan gives 0, which ADO.NET treats as no
                    ' limit.
                    cmd.CommandTimeout = CInt(pv_Timeout.TotalSeconds)
                    '-Execute SQL statement.
                    If pv_IsScalar Then
                        ' A NULL in the first column of the first row becomes an empty string. No
                        ' rows gives Nothing, which CStr also turns into an empty string.
                        lvRowsAffected = cmd.ExecuteScalar
                        If IsDBNull(lvRowsAffected) Then lvRowsAffected = String.Empty
                    Else
                        lvRowsAffected = cmd.ExecuteNonQuery
                        If IsDBNull(lvRowsAffected) Then lvRowsAffected = "0"
                    End If
                    ' The ByRef result is written only after the command succeeds, so on failure
                    ' the caller's value is left unchanged.
                    pv_ScalarResultOrRowsAffected = CStr(lvRowsAffected)
                End Using
            End Using
        Catch ex As Exception
            ' The password is masked before the connection string is recorded, so "Pwd=abc;" is
            ' stored as "Pwd=*****;".
            ex.Data.Add("pv_ConnString", If(pv_ConnString Is Nothing, Nothing, Regex.Replace(pv_ConnString, "(Password|Pwd)\s*=[^;]*", "$1=*****", RegexOptions.IgnoreCase)))
            ex.Data.Add("pv_Sql", pv_Sql)
            ex.Data.Add("pv_IsScalar", pv_IsScalar.ToString)
            ex.Data.Add("pv_Timeout (In Seconds)", pv_Timeout.TotalSeconds.ToString)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

#End Region

#Region "Database Value Conversion"

    ''' <summary>
    ''' Convert value to Integer value.
    ''' </summary>
    ''' <param name="pv_objVal">Value to convert.</param>
    ''' <param name="pv_iNullOrEmptyVal">[Optional, Default = 0] When NULL or Empty, use this value.</param>
    ''' <returns>Returns an integer.</returns>
    ''' <remarks>2018.04.07</remarks>
    Public Function ObjToInteger(ByVal pv_objVal As Object, _
                                 Optional pv_iNullOrEmptyVal As Integer = 0) As Integer
        Dim retInt As Integer
        ' DBNull.Value has an empty ToString, so it takes the default. So does any text
        ' Integer.TryParse rejects, such as "12.5".
        If Not Integer.TryParse(pv_objVal?.ToString, retInt) Then retInt = pv_iNullOrEmptyVal
        Return retInt
    End Function

    ''' <summary>
    ''' Convert value to Double value.
    ''' </summary>
    ''' <param name="pv_objVal">Value to convert.</param>
    ''' <param name="pv_dblNullOrEmptyVal">[Optional, Default = 0] When NULL or Empty, use this value.</param>
    ''' <returns>Returns a double.</returns>
    ''' <remarks>2018.04.07</remarks>
    Public Function ObjToDouble(ByVal pv_objVal As Object, _
                                Optional pv_dblNullOrEmptyVal As Double = 0.0) As Double
        Dim retDbl As Double
        ' Parsing uses the current culture, so the decimal separator depends on the machine
        ' settings.
        If Not Double.TryParse(pv_objVal?.ToString, retDbl) Then retDbl = pv_dblNullOrEmptyVal
        Return retDbl
    End Function

    ''' <summary>
    ''' Convert value to Decimal value.
    ''' </summary>
    ''' <param name="pv_objVal">Value to convert.</param>
    ''' <param name="pv_decNullOrEmptyVal">[Optional, Default = 0] When NULL or Empty, use this value.</param>
    ''' <returns>Returns a decimal.</returns>
    ''' <remarks>2018.04.07</remarks>
    Public Function ObjToDecimal(ByVal pv_objVal As Object, _
                                 Optional pv_decNullOrEmptyVal As Decimal = 0D) As Decimal
        Dim retDec As Decimal
        ' Parsing uses the current culture, so the decimal separator depends on the machine
        ' settings.
        If Not Decimal.TryParse(pv_objVal?.ToString, retDec) Then retDec = pv_decNullOrEmptyVal
        Return retDec
    End Function

    ''' <summary>
    ''' Convert value to String value.
    ''' </summary>
    ''' <param name="pv_objVal">Value to convert.</param>
    ''' <param name="pv_strNullOrEmptyVal">[Optional, Default = empty string] When NULL or Empty, use this value.</param>
    ''' <returns>Returns a string.</returns>
    ''' <remarks>2018.04.07</remarks>
    Public Function ObjToString(ByVal pv_objVal As Object, _
                                Optional pv_strNullOrEmptyVal As String = "") As String
        Dim retStr As String
        ' Whitespace-only values trim to empty and take the default. Non-empty results come back
        ' trimmed.
        retStr = pv_objVal?.ToString.Trim
        '-Test for Null, Empty, or White Space.
        If String.IsNullOrEmpty(retStr) Then retStr = pv_strNullOrEmptyVal
        Return retStr
    End Function

    ''' <summary>
    ''' Convert value to String value representing its Boolean
    ''' equivelant value.
    ''' </summary>
    ''' <param name="pv_objVal">Value to convert.</param>
    ''' <param name="pv_strNullOrEmptyVal">[Optional, Default = N] When NULL or Empty, use this value.</param>
    ''' <param name="pv_strTrueVal">[Optional, Default = Y] When Object Value is True, use this value.</param>
    ''' <param name="pv_strFalseVal">[Optional, Default = N] When False, use this value.</param>
    ''' <returns>Returns a string.</returns>
    ''' <remarks>2018.04.07</remarks>
    Public Function ObjStringToBool(ByVal pv_objVal As Object, _
                                    Optional pv_strNullOrEmptyVal As String = "N", _
                                    Optional pv_strTrueVal As String = "Y", _
                                    Optional pv_strFalseVal As String = "N") As String
        Dim retStr As String
        Dim retBool As Boolean
        ' The result is the text "True" or "False", not the Y/N input. With the defaults, empty
        ' input gives "False", and a value matching neither argument also gives "False". If the
        ' true and false values are equal, true wins because it is tested first.
        retStr = pv_objVal?.ToString.Trim
        '-Test for Null, Empty, or White Space.
        If String.IsNullOrEmpty(retStr) Then retStr = pv_strNullOrEmptyVal
        '-Convert value to a Boolean value.
        Select Case retStr
            Case pv_strTrueVal
                retBool = True
            Case pv_strFalseVal
                retBool = False
        End Select
        Return CStr(retBool)
    End Function

    ''' <summary>
    ''' Convert Date value to Decimal value in yyyyMMdd form.
    ''' </summary>
    ''' <param name="pv_objVal">Value to convert.</param>
    ''' <returns>Returns a Decimal.</returns>
    ''' <remarks>2018.04.07</remarks>
    Public Function ObjDateToDecimal_YYYYMMDD(ByVal pv_objVal As Object) As Decimal
        Dim retDec As Decimal
        ' A date of 7 April 2018 gives 20180407D.
        retDec = Convert.ToDecimal(String.Format("{0:yyyyMMdd}", pv_objVal))
        Return retDec
    End Function

#End Region

#Region "Other Helpers"

    ''' <summary>
    '''Convert Double from AS400
    ''' </summary>
    ''' <param name="strInput">Character data from AS400.</param>
    ''' <param name="NbrOfDecimals">Number of decimals in field.</param>
    ''' <returns>Decimal</returns>
    ''' <remarks>2016.08.25</remarks>
    Public Function ConvertAS400StrToDbl(ByVal strInput As String, ByVal NbrOfDecimals As Integer) As Decimal
        ConvertAS400StrToDbl = 0
        Try
            ' Empty or whitespace-only input returns 0.
            If Len(Trim(strInput)) > 0 Then
                ' For non-numeric text, the last character is replaced by the digit from the table
                ' below and the result is negated. Example with 2 decimals: "1234}" becomes
                ' "12340", then "123.40", then -123.4. A trailing space leaves the result at 0. A
                ' last character not in the table is kept as is, so the parse throws and the error is
                ' rethrown.
                If Not IsNumeric(strInput) Then
                    Dim strTemp As String = ""
                    strTemp = Mid(strInput, Len(strInput), 1)
                    If Not strTemp = " " Then
                        Select Case strTemp
                            Case "}" : strTemp = "0"
                            Case "J" : strTemp = "1"
                            Case "K" : strTemp = "2"
                            Case "L" : strTemp = "3"
                            Case "M" : strTemp = "4"
                            Case "N" : strTemp = "5"
                            Case "O" : strTemp = "6"
                            Case "P" : strTemp = "7"
                            Case "Q" : strTemp = "8"
                            Case "R" : strTemp = "9"
                        End Select
                        Mid(strInput, Len(strInput), 1) = strTemp
                        strInput = strInput.Insert((Len(strInput) - NbrOfDecimals), ".")
                        ConvertAS400StrToDbl = (Double.Parse(strInput, Globalization.CultureInfo.InvariantCulture) * -1)
                    End If
                ElseIf IsNumeric(strInput) Then
                    ' The decimal point goes NbrOfDecimals characters from the end, so "12345"
                    ' with 2 decimals gives 123.45. More decimals than characters makes Insert
                    ' throw.
                    strInput = strInput.Insert((Len(strInput) - NbrOfDecimals), ".")
                    ConvertAS400StrToDbl = Double.Parse(strInput, Globalization.CultureInfo.InvariantCulture)
                End If
            End If
        Catch ex As Exception
            ex.Data.Add("strInput", strInput)
            ex.Data.Add("NbrOfDecimals", NbrOfDecimals)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    ''' <summary>
    ''' Convert AS400 string date to .Net date.
    ''' </summary>
    ''' <param name="pv_strAS400Date"></param>
    ''' <param name="pv_iNumDigits"></param>
    ''' <returns></returns>
    ''' <remarks>2018.02.12</remarks>
    Public Function ConvertAS400Date(ByVal pv_strAS400Date As String, ByVal pv_iNumDigits As Integer) As Date
        Dim retDat As Date
        Dim retStr As String = ""
        Dim lvNowYear As Integer = 0
        Dim lvAS400Dateyy As Integer = 0
        Try
            ' And evaluates both sides, so CDbl runs for every digit count. Non-numeric input is
            ' rethrown even when pv_iNumDigits is 8. Six-digit input is rewritten as eight digits:
            ' digits 5-6 become the year after a century prefix, followed by digits 1-2 and then
            ' 3-4. A zero value skips this step.
            If pv_iNumDigits = 6 And CDbl(pv_strAS400Date) <> 0 Then
                pv_strAS400Date = pv_strAS400Date.ToString.PadLeft(6, "0"c)
                lvNowYear = Now.Year
                ' Example for 2024: the last two digits, 24, are below 85, so the year stays 2024.
                ' Then 2024 - 90 = 1934, which gives a cutoff of 34.
                If CDbl(Mid(lvNowYear, 3, 2)) < 85 Then
                    lvNowYear = CInt(String.Format("{0}{1}", "20", Mid(lvNowYear, 3, 2)))
                Else
                    lvNowYear = CInt(String.Format("{0}{1}", "19", Mid(lvNowYear, 3, 2)))
                End If
                lvAS400Dateyy = CInt(Mid(lvNowYear - 90, 3, 2))
                ' With a cutoff of 34, "031524" becomes "20240315" and "031599" becomes
                ' "19990315".
                If CDbl(Mid(pv_strAS400Date, 5, 2)) < lvAS400Dateyy Then
                    retStr = String.Format("{0}{1}{2}", "20" & Mid(pv_strAS400Date, 5, 2), Mid(pv_strAS400Date, 1, 2), Mid(pv_strAS400Date, 3, 2))
                Else
                    retStr = String.Format("{0}{1}{2}", "19" & Mid(pv_strAS400Date, 5, 2), Mid(pv_strAS400Date, 1, 2), Mid(pv_strAS400Date, 3, 2))
                End If
                pv_strAS400Date = retStr
                pv_iNumDigits = 8
            End If
        Catch ex As Exception
            ex.Data.Add("pv_strAS400Date", pv_strAS400Date)
            ex.Data.Add("pv_iNumDigits", pv_iNumDigits.ToString)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        ' Only 6 and 8 are handled. Any other digit count leaves retStr empty, and any text IsDate
        ' rejects (such as "00/00/00" from a zero) returns the default Date instead of throwing.
        Select Case pv_iNumDigits
            Case 6
                retStr = pv_strAS400Date.ToString.PadLeft(6, "0"c)
                retStr = String.Format("{0}/{1}/{2}", Mid(retStr, 1, 2), Mid(retStr, 3, 2), Mid(retStr, 5, 2))
            Case 8
                retStr = pv_strAS400Date.ToString.PadLeft(8, "0"c)
                retStr = String.Format("{0}/{1}/{2}", Mid(retStr, 1, 4), Mid(retStr, 5, 2), Mid(retStr, 7, 2))
        End Select
        If IsDate(retStr) Then retDat = CDate(retStr)
        Return retDat
    End Function

    Public Function ChkDBNullDecimal(ByVal pv_objValue As Object) As Decimal
        If TypeOf pv_objValue Is System.DBNull Then
            Return 0
        Else
            ' DirectCast unboxes only the exact type, so a boxed Integer or Double here throws
            ' InvalidCastException. ChkDBNullDbl uses Convert and accepts any numeric type.
            Return DirectCast(pv_objValue, Decimal)
        End If
    End Function

    Public Function ChkDBNullDbl(ByVal pv_objValue As Object) As Double
        If TypeOf pv_objValue Is System.DBNull Then
            Return 0.0#
        Else
            Return Convert.ToDouble(pv_objValue)
        End If
    End Function

    Public Function ChkDBNullInt(ByVal pv_objValue As Object) As Integer
        If TypeOf pv_objValue Is System.DBNull Then
            Return 0
        Else
            ' The boxed value must be an Integer, since DirectCast does not convert a Short or
            ' Decimal.
            Return DirectCast(pv_objValue, Integer)
        End If
    End Function

    Public Function ChkDBNullShort(ByVal pv_objValue As Object) As Integer
        If TypeOf pv_objValue Is System.DBNull Then
            Return 0
        Else
            ' The boxed value must be a Short. It then widens to the Integer return type.
            Return DirectCast(pv_objValue, Short)
        End If
    End Function

    Public Function ChkDBNullDate(ByVal pv_objValue As Object) As Date
        If TypeOf pv_objValue Is System.DBNull Then
            ' Nothing as a Date is 1/1/0001, which is the value callers get for DBNull.
            Return Nothing
        Else
            Return DirectCast(pv_objValue, Date)
        End If
    End Function

#End Region

End Module
