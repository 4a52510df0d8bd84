Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Reflection
Imports System.Linq.Expressions
Imports System.Windows.Forms
Imports System.Threading

Public Module ExtensionLib

#Region "XTENSIONS"

  ''' <summary>
  ''' If Message handler is instantiated for the caller's object,
  ''' send the Message.
  ''' </summary>
  ''' <param name="pv_Messenger"></param>
  ''' <param name="pv_Message"></param>
  ''' <remarks></remarks>
  <Extension()>
  Public Sub Send(pv_Messenger As PubLib.Messenger, pv_Message As String)
    Try
      If Not pv_Messenger Is Nothing Then
        pv_Messenger.Invoke(pv_Message)
      End If
    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Convert EnumState to its integer value.
  ''' If conversion fails, return pv_EnumValIfParseFails.
  ''' </summary>
  ''' <typeparam name="pv_EnumType"></typeparam>
  ''' <param name="pv_EnumStringVal"></param>
  ''' <param name="pv_EnumValIfParseFails"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xGetEnumVal(Of pv_EnumType)(pv_EnumStringVal As String, pv_EnumValIfParseFails As Integer) As Integer
    Try
      Try
        Return CInt([Enum].Parse(GetType(pv_EnumType), pv_EnumStringVal, True))
      Catch ex1 As Exception
        Return pv_EnumValIfParseFails
      End Try
    Catch ex As Exception
      With ex
        .Data.Add("pv_EnumType", GetType(pv_EnumType).ToString)
        .Data.Add("pv_EnumStringVal", pv_EnumStringVal.ToString)
        .Data.Add("pv_EnumValIfParseFails", pv_EnumValIfParseFails.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Translate anonymous MethodInvoker to Action<> delegate compatible 
  ''' with Linq.Expressions. Expresions allow access to passed function (see variable
  ''' xxx in example below).  Also, Action handles invokation so a separate invoke is
  ''' not required.
  ''' </summary>
  ''' <param name="control"></param>
  ''' <param name="action"></param>
  ''' <remarks>
  ''' Thread.CurrentThread.IsBackground = True
  ''' xctl.Invoke(Sub() xmeth(throwaway1)) underscore throwaway2
  ''' </remarks>
  <Extension()>
  Public Sub Invoke(ByVal control As Control, ByVal action As Action)
    If (control.InvokeRequired) Then
      control.Invoke(New MethodInvoker(Sub() action.Invoke))
    Else
      action.Invoke()
    End If
  End Sub

#End Region


#Region "Exceptions"

  ''' <summary>
  '''  Expands exception to show key and value.
  ''' </summary>
  ''' <param name="pv_Exception">The exception object</param>
  ''' <param name="pv_Explanation">An
  ''' explanation of what happened or not but a programmer (you).</param>
  ''' <returns>String containing error info and extra information as key value pairs.</returns>
  ''' <remarks>The call stack shows you the path from the code that generated the error all
  ''' the way back to the code on the top of the stack. Starting with the first call
  ''' below the top of the call stack is the code that called the function that generated
  ''' the error. You can backtrack from there to figure out exactly what is happening.
  ''' It is not always simple, but it is better than nothing when debugging problems</remarks>
  <Extension()>
  Public Function xGetExceptionInfo(pv_Exception As Exception, Optional pv_Explanation As String = "") As String
    'Purpose:   Expands exception to show key and value.
    Dim strFunction As String = ""
    Dim strProc As String = ""
    Dim strParameterList As String = ""
    Dim strMessage As String = ""
    Dim strExtraInfo As String = ""
    Dim strExceptionInfo As String = ""
    Try
      'Get the function and parameters.
      strFunction = pv_Exception.TargetSite.DeclaringType.ToString
      strProc = pv_Exception.TargetSite.Name
      strMessage = pv_Exception.Message
      For Each pinfo As Reflection.ParameterInfo In pv_Exception.TargetSite.GetParameters
        If Not String.IsNullOrEmpty(strParameterList) Then strParameterList += ","
        strParameterList += String.Format("{0} {1}", pinfo.Name.ToString, pinfo.ParameterType.ToString)
      Next

      'Collect any extra information the developer put in.
      For Each de As DictionaryEntry In pv_Exception.Data
        strExtraInfo += String.Format("[{0}]: {1}", de.Key.ToString, de.Value) & System.Environment.NewLine
      Next

      strExceptionInfo = strExtraInfo
      If Not String.IsNullOrEmpty(pv_Explanation) Then
        strExceptionInfo += pv_Explanation & System.Environment.NewLine + System.Environment.NewLine
      End If

      strExceptionInfo += String.Format("ERROR IN {0}.{1}({2})", pv_Exception.TargetSite.ReflectedType.FullName, pv_Exception.TargetSite.Name, strParameterList) & System.Environment.NewLine
      strExceptionInfo += strMessage

    Catch ex As Exception
      'In the event of programming error in this function, report what we were able to retrieve.
      strExceptionInfo = String.Format("Unexpected error in AppLib.GetExceptionInfo: {0}", ex.Message) & System.Environment.NewLine
      strExceptionInfo += "Error Info Collected: " & System.Environment.NewLine
      strExceptionInfo += String.Format("{0}: {1}.{2}({3})", "Function", strFunction, strProc, strParameterList) & System.Environment.NewLine
      strExceptionInfo += String.Format("{0}: {1}", "ErrorMessage", strMessage) & System.Environment.NewLine
      strExceptionInfo += If(String.IsNullOrEmpty(strExtraInfo), "", "Extra Info: " & System.Environment.NewLine + strExtraInfo)
    End Try
    Return strExceptionInfo
  End Function

  <Extension>
  Public Function xGetExceptionStackTrace(ByVal pv_Exception As Exception) As String
    ' Purpose:  Return Exception.StackTrace for the given scenario.
    '           If no InnerException, return:
    '           Source, Stack Trace, Target Site, Inner Exception=None.
    '           If InnerException, return:
    '           Source, Stack Trace, Target Site, Inner Exception=<Inner Exception Message>.

    Try
      ' Determine if there is an InnerException.
      Dim strInnerException As String = "None"

      ' There is an InnerException.
      If pv_Exception.InnerException IsNot Nothing Then
        strInnerException = pv_Exception.InnerException.Message
      End If

      ' Build strings.
      Dim strSource As String = pv_Exception.Source.ToString().Trim()
      Dim strStackTrace As String = pv_Exception.StackTrace.ToString().Trim()
      Dim strTargetSite As String = pv_Exception.TargetSite.ToString().Trim()

      ' Build return value.
      xGetExceptionStackTrace = "Source: " + strSource + Environment.NewLine
      xGetExceptionStackTrace += "Stack Trace: " + strStackTrace + Environment.NewLine
      xGetExceptionStackTrace += "Target Site: " + strTargetSite + Environment.NewLine
      xGetExceptionStackTrace += "Inner Exception: " + strInnerException
    Catch ex As Exception
      xGetExceptionStackTrace = "Failure while retreiving stack trace: " & xGetExceptionInfo(ex)
    End Try
  End Function

  <Extension()>
  Public Function xGetExceptionDetail(ByVal pv_Exception As Exception) As String

    ' Purpose:  Return detail for exceptions in main code paths.

    Try
      ' Initialize return value.
      xGetExceptionDetail = xGetExceptionStackTrace(pv_Exception)

      ' Append error information.
      xGetExceptionDetail += System.Environment.NewLine + System.Environment.NewLine
      xGetExceptionDetail += xGetExceptionInfo(pv_Exception)
    Catch ex As Exception
      xGetExceptionDetail = "Failure while retreiving exception details: " & xGetExceptionInfo(ex)
    End Try
  End Function

#End Region

#Region "STRING Functions"

  <Extension()>
  Public Function xBefore(ByVal pv_StringToSearch As String, pv_StringToFind As String, pv_IgnoreCase As Boolean) As String
    'Purpose:   Returns the substring before the pv_StringToFind, if found, else empty string.
    'Examples:
    '  ?xBefore("AcctLoader.exe.config",".exe") --> "AcctLoader"
    '  ?xBefore("AcctLoader.exe.config",".EXE",False) --> ""
    '  ?xBefore("AcctLoader.exe.config",".EXE",True) -> "AcctLoader"
    Dim intIndexOf As Integer
    xBefore = ""
    Try
      If pv_IgnoreCase = True Then
        intIndexOf = pv_StringToSearch.IndexOf(pv_StringToFind, System.StringComparison.OrdinalIgnoreCase)
      Else
        intIndexOf = pv_StringToSearch.IndexOf(pv_StringToFind)
      End If
      If Not intIndexOf = -1 Then
        xBefore = pv_StringToSearch.Substring(0, intIndexOf)
      End If
    Catch ex As Exception
      With ex
        .Data.Add("pv_StringToSearch", pv_StringToSearch)
        .Data.Add("pv_StringToFind", pv_StringToFind)
        .Data.Add("pv_IgnoreCase", pv_IgnoreCase)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  <Extension()>
  Public Function xAfter(ByVal pv_StringToSearch As String, pv_StringToFind As String, pv_IgnoreCase As Boolean) As String
    'Purpose:   Return the substring after pv_StringToFind, if found, else empty.
    'Example:   See xBefore examples but reverse the returns.
    Dim intIndexOf As Integer
    xAfter = ""
    Try
      If pv_IgnoreCase = True Then
        intIndexOf = pv_StringToSearch.LastIndexOf(pv_StringToFind, System.StringComparison.OrdinalIgnoreCase)
      Else
        intIndexOf = pv_StringToSearch.LastIndexOf(pv_StringToFind)
      End If
      If Not intIndexOf = -1 Then
        Dim AfterIndex As Integer = intIndexOf + pv_StringToFind.Length
        If AfterIndex < pv_StringToSearch.Length Then
          xAfter = pv_StringToSearch.Substring(AfterIndex)
        End If
      End If
    Catch ex As Exception
      With ex
        .Data.Add("pv_StringToSearch", pv_StringToSearch)
        .Data.Add("pv_StringToFind", pv_StringToFind)
        .Data.Add("pv_IgnoreCase", pv_IgnoreCase)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  <Extension()>
  Public Sub xAppendToStringList(ByRef pvio_StringList As String, pv_StringToAdd As String, pv_Delim As String, pv_Unique As Boolean)
    'Purpose:   Appends the passed string onto the end of the passed string list.
    '           If a string list Is empty then No delim Is added, otherwise a delim Is appended
    '           before the new string that Is added.
    '           If pv_Unique = True then only add the new string if it Is unique.
    Dim boolFound As Boolean
    Dim strListItem As String
    Try
      boolFound = False
      If pv_Unique = True Then
        For Each strListItem In pvio_StringList.Split(CChar(pv_Delim))
          If pv_StringToAdd = strListItem Then
            boolFound = True
            Exit For
          End If
        Next
      End If
      If boolFound = False Then
        If Not String.IsNullOrWhiteSpace(pvio_StringList) Then
          pvio_StringList += pv_Delim
        End If
        pvio_StringList += pv_StringToAdd
      End If
    Catch ex As Exception
      With ex
        .Data.Add("pvio_StringList", pvio_StringList)
        .Data.Add("pv_StringToAdd", pv_StringToAdd)
        .Data.Add("pv_Delim", pv_Delim)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Sub

  ''' <summary>
  ''' Use: stringBuilder = xLog(stringBuilder,"{0}:{1}, pv_arrayString(0), pv_arrayString(1), )
  ''' </summary>
  ''' <param name="pvio_String"></param>
  ''' <param name="pv_Message"></param>
  ''' <remarks></remarks>
  <Extension()>
  Public Sub xLog(ByRef pvio_String As String, pv_Message As String)
    pvio_String += (pv_Message & Environment.NewLine)
  End Sub

  ''' <summary>
  ''' Use: stringBuilder = xLog(stringBuilder,"{0}:{1}, pv_arrayString(0), pv_arrayString(1), )
  ''' </summary>
  ''' <param name="pvio_String"></param>
  ''' <param name="pv_Format"></param>
  ''' <param name="pv_Args"></param>
  ''' <remarks></remarks>
  <Extension()>
  Public Sub xLog(ByRef pvio_String As String, pv_Format As String, ParamArray pv_Args() As String)
    Try
      If pv_Args.Length = 0 Then
        xLog(pvio_String, pv_Format)
        Return
      End If
      xLog(pvio_String, String.Format(pv_Format, pv_Args))
    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
  End Sub

#End Region

#Region "NUMERIC Functions"

  <Extension()>
  Public Function xTruncateToSignificantDigits(pv_Val As Double, pv_SignificantDigits As Integer) As Double
    Try
      Dim multiplier As Decimal = CDec(Math.Pow(10, Convert.ToDouble(pv_SignificantDigits)))
      Dim unrounded As Decimal = CDec(pv_Val * multiplier)
      Dim truncated As Decimal = Math.Truncate(unrounded)
      Dim result As Decimal = truncated / multiplier
      Return Convert.ToDouble(result)
    Catch ex As Exception
      With ex
        .Data.Add("pv_Val", pv_Val)
        .Data.Add("pv_SignificantDigits", pv_SignificantDigits)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

#End Region

#Region "BOOLEAN Functions"

  ''' <summary>
  ''' Must be called explicitly by variable as follows: var.xToString
  ''' </summary>
  ''' <param name="pv_Val"></param>
  ''' <param name="pv_NullOrEmptyVal"></param>
  ''' <param name="pv_TrueVal"></param>
  ''' <param name="pv_FalseVal"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xToString(pv_Val As Boolean, Optional pv_NullOrEmptyVal As Boolean = False, Optional pv_TrueVal As String = "Y", Optional pv_FalseVal As String = "N") As String
    Dim boolVal As Boolean

    xToString = ""
    Try
      'If string val is not convertible, default to on of the false conditions.
      If Not Boolean.TryParse(CStr(pv_Val), boolVal) Then
        boolVal = pv_NullOrEmptyVal
      End If

      'Convert boolVal to a checkbox if required.
      If boolVal = False Then
        xToString = pv_FalseVal
      Else
        xToString = pv_TrueVal
      End If
    Catch ex As Exception
      With ex
        .Data.Add("pv_Val", pv_Val)
        .Data.Add("pv_NullOrEmptyVal", pv_NullOrEmptyVal)
        .Data.Add("pv_TrueVal", pv_TrueVal)
        .Data.Add("pv_FalseVal", pv_FalseVal)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

#End Region

#Region "DATETIME Functions"

#End Region

#Region "BINARY Functions"


#End Region

#Region "OBJECT Functions"


#End Region

#Region "DB4O Functions"


#End Region

#Region "DATASET Functions"

  ''' <summary>
  ''' Populates Data Table based on objects 
  ''' implementing the IQueryable interface.
  ''' </summary>
  ''' <param name="pv_IEnum"></param>
  ''' <param name="pv_NewDataTableName"></param>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xLinqToDataTable(pv_IEnum As System.Collections.IEnumerable, pv_NewDataTableName As String) As DataTable
    Dim dt As DataTable = Nothing

    Try
      If pv_IEnum Is Nothing Then
        Throw New Exception("IEnumerable parameter is nothing.")
      End If

      'Create the datatable.
      dt = New DataTable(pv_NewDataTableName)
      Dim properties() As PropertyInfo = Nothing

      'Get data from IEnumerable object and add it to the DataTable.
      For Each item In pv_IEnum
        'add table columns (one time only)
        If properties Is Nothing Then
          properties = item.GetType().GetProperties()
          For Each fi As PropertyInfo In properties
            Dim type As Type = fi.PropertyType


            If type.IsGenericType AndAlso (type.GetGenericTypeDefinition() Is GetType(Nullable(Of ))) Then
              type = type.GetGenericArguments()(0)
            End If

            dt.Columns.Add(New DataColumn(fi.Name, type))

          Next
        End If

        'populate the datatable from IEnumerable
        Dim lrow As DataRow = dt.NewRow()
        For Each pinfo As PropertyInfo In properties
          lrow(pinfo.Name) = If(pinfo.GetValue(item, Nothing) Is Nothing, DBNull.Value, pinfo.GetValue(item, Nothing))
        Next
        dt.Rows.Add(lrow)
      Next

    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
    Return dt
  End Function

  ''' <summary>
  ''' Return a formatted string representing the TimeSpan Structure.
  ''' </summary>
  ''' <param name="pv_Timespan"></param>
  ''' <returns>hh:mm:ss.sss string </returns>
  ''' <remarks>pv_Timespan is used because ts conflicts with System.TimeSpan module.</remarks>
  <Extension()>
  Public Function xToStringHHMMSSMS(pv_Timespan As TimeSpan) As String
    Dim strRetVal As String = Nothing

    Try
      strRetVal = String.Format("{0:00}:{1:00}:{2:00}.{3:00}", pv_Timespan.Hours, pv_Timespan.Minutes, pv_Timespan.Seconds, pv_Timespan.Milliseconds \ 10)
    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
    Return strRetVal
  End Function

#End Region

#Region "DATATABLE Functions"

  ''' <summary>
  ''' Log DataSet with tables having relationships
  ''' to be read by the Outlook MyPkgMan_Core.
  ''' The relationship of master-child values are
  ''' denormalized. Master-Child1-Child2 are flattened so that
  ''' each child values are added to master value as seen below:
  ''' master1, child11, child12, child21, child22 ... master2 ...
  ''' </summary>
  ''' <param name="pv_Dataset"></param>
  ''' <param name="pv_WriteSchemas"></param>
  ''' <param name="pv_WriteRows"></param>
  ''' <param name="pv_ShowRowStates"></param>
  ''' <returns></returns>
  ''' <remarks>See remarks in DataSetToFlatString.</remarks>
  <Extension()>
  Public Function xToText(pv_Dataset As DataSet, pv_WriteSchemas As Boolean, pv_WriteRows As Boolean, pv_ShowRowStates As Boolean) As String
    Dim dt As DataTable

    xToText = ""
    Try
      For Each dt In pv_Dataset.Tables
        xToText += xLog(dt, "", pv_WriteSchemas, pv_WriteRows, pv_ShowRowStates)
        xToText += Environment.NewLine
      Next
    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
  End Function

  ''' <summary>
  '''  Appends Dataset information to Filepath in a form of a text table
  ''' </summary>
  ''' <param name="pv_Dataset"></param>
  ''' <param name="pv_Filepath"></param>
  ''' <param name="pv_WriteSchemas"></param>
  ''' <param name="pv_WriteRows"></param>
  ''' <param name="pv_ShowRowStates"></param>
  ''' <remarks>Promoting catches to outside function to halt processing.</remarks>
  <Extension()>
  Public Sub xLogToFilepath(pv_Dataset As DataSet, pv_Filepath As String, pv_WriteSchemas As Boolean, pv_WriteRows As Boolean, pv_ShowRowStates As Boolean)
    Dim dt As DataTable
    Try
      For Each dt In pv_Dataset.Tables
        System.IO.File.AppendAllText(pv_Filepath, xLog(dt, "", pv_WriteSchemas, pv_WriteRows, pv_ShowRowStates))
        System.IO.File.AppendAllText(pv_Filepath, System.Environment.NewLine)
      Next
    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Format: <table name>.<column name>,<table name>.<column name>
  ''' </summary>
  ''' <param name="pv_DataTable"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xColumnNames(pv_DataTable As DataTable) As String
    Dim dc As DataColumn
    xColumnNames = ""
    Try
      For Each dc In pv_DataTable.Columns
        If Not String.IsNullOrEmpty(xColumnNames) Then
          xColumnNames += ","
        End If
        xColumnNames += String.Format("{0}", dc.ColumnName)
      Next

    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' <table name>.<column name>,<table name>.<column name>
  ''' </summary>
  ''' <param name="pv_DataTable"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xColumnNamesPK(pv_DataTable As DataTable) As String
    Dim dc As DataColumn
    xColumnNamesPK = ""
    Try
      For Each dc In pv_DataTable.PrimaryKey
        If Not String.IsNullOrEmpty(xColumnNamesPK) Then
          xColumnNamesPK += ","
        End If
        xColumnNamesPK += String.Format("{0}", dc.ColumnName)
      Next
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  <Extension()>
  Public Function xColumnsFormatString(pv_DataTable As DataTable, pv_strTextDelim As Char) As String
    Dim dc As DataColumn
    xColumnsFormatString = ""
    Try
      For Each dc In pv_DataTable.Columns
        If Not String.IsNullOrEmpty(xColumnsFormatString) Then
          xColumnsFormatString += ","
        End If
        xColumnsFormatString += xFormatString(dc, dc.Ordinal, pv_strTextDelim)
      Next
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_strTextDelim", pv_strTextDelim)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Delimits column names for a header row.
  ''' </summary>
  ''' <param name="pv_DataTable"></param>
  ''' <param name="pv_strDelim"></param>
  ''' <param name="pv_strTextQualifier"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xRowHeaderToText(pv_DataTable As DataTable, pv_strDelim As Char, pv_strTextQualifier As Char) As String
    Dim dc As DataColumn
    xRowHeaderToText = ""
    Try
      For Each dc In pv_DataTable.Columns
        If Not String.IsNullOrEmpty(xRowHeaderToText) Then
          xRowHeaderToText += pv_strDelim
        End If
        xRowHeaderToText += String.Format("{0}{1}{0}", pv_strTextQualifier, dc.ColumnName)
      Next
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_strDelim", pv_strDelim)
        .Data.Add("pv_strTextQualifier", pv_strTextQualifier)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Build the Text of the DataTable.
  '''  For a row not modified, the format string should be:
  '''      {0}{5}{1}{5}{2}{5}{3}.....
  '''  For a row modified, the format string should be:
  '''      {0}{5}*{1}*{5}{2}{5}{3}....
  '''  For a row marked as deleted, the format string should be:
  '''      <delete><pk1>pk2>...<pk99>
  '''  For a row added, the format string should be:
  '''      {0}{5}+{1}+{5}{2}{5}{3}....
  ''' </summary>
  ''' <param name="pv_DataTable"></param>
  ''' <param name="pv_strTextQualifier"></param>
  ''' <param name="pv_strCustomFormatForColumns"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xRowsToText(pv_DataTable As DataTable, pv_strTextQualifier As Char, Optional pv_strCustomFormatForColumns As String = "") As String
    Dim dr As DataRow
    xRowsToText = ""
    Dim rowtext As String
    Try
      'Create the string that formats how we write each row.
      Dim strFormatColumns As String = pv_strCustomFormatForColumns
      If String.IsNullOrEmpty(strFormatColumns) Then
        strFormatColumns = xColumnsFormatString(pv_DataTable, pv_strTextQualifier)
      End If

      For Each dr In pv_DataTable.Rows
        rowtext = ""
        Select Case dr.RowState
          Case DataRowState.Unchanged, DataRowState.Added, DataRowState.Modified
            rowtext = String.Format(strFormatColumns, dr.ItemArray)
            xRowsToText += rowtext & Environment.NewLine
        End Select
      Next

    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_strTextQualifier", pv_strTextQualifier)
        .Data.Add("pv_strCustomFormatForColumns", pv_strCustomFormatForColumns)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  <Extension()>
  Public Function xTableToText(pv_DataTable As DataTable, pv_strDelim As Char, pv_strTextQualifier As Char, Optional pv_strCustomFormatForColumns As String = "") As String
    xTableToText = ""
    Try
      'Initialize return value.
      xTableToText = xRowHeaderToText(pv_DataTable, pv_strDelim, pv_strTextQualifier) _
                      & Environment.NewLine _
                      & xRowsToText(pv_DataTable, pv_strTextQualifier, pv_strCustomFormatForColumns)
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_strDelim", pv_strDelim)
        .Data.Add("pv_strTextQualifier", pv_strTextQualifier)
        .Data.Add("pv_strCustomFormatForColumns", pv_strCustomFormatForColumns)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Purpose: Override table's Primary Key in case of Error: cannot load dataset.
  ''' </summary>
  ''' <param name="pv_DataTable">datatable object</param>
  ''' <param name="pv_strColumnNamesPK">any columns separated by commas (no spaces)</param>
  ''' <remarks></remarks>
  <Extension()>
  Public Sub xOverridePrimaryKey(pv_DataTable As DataTable, pv_strColumnNamesPK As String)
    Dim PK() As DataColumn ' Array to hold Primary Key column.
    Dim arrayPK() As String
    Dim i As Integer
    Try
      arrayPK = pv_strColumnNamesPK.Split(CChar(","))
      If arrayPK.Length > 0 Then
        ReDim PK(arrayPK.Length - 1)
        For i = 0 To arrayPK.Length - 1
          PK(i) = pv_DataTable.Columns(arrayPK(i))
        Next
        pv_DataTable.PrimaryKey = PK
      End If
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_strColumnNamesPK", pv_strColumnNamesPK)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Sub

  ''' <summary>
  ''' Good for marking all rows but does not delete rows from DB.
  ''' </summary>
  ''' <param name="pv_DataTable"></param>
  ''' <remarks></remarks>
  <Extension()>
  Public Sub xDeleteAllRows(pv_DataTable As DataTable)
    Dim dr As DataRow
    Try
      For Each dr In pv_DataTable.Select()
        If Not dr.RowState = DataRowState.Deleted Then
          dr.Delete()
        End If
      Next
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Sub

  <Extension()>
  Public Function xTableAndDataSetName(pv_DataTable As DataTable) As String
    xTableAndDataSetName = ""
    Try
      Dim strDataSetName As String = ""
      If Not (pv_DataTable.DataSet Is Nothing) Then
        strDataSetName = String.Format("[{0}].", pv_DataTable.DataSet.DataSetName.ToString)
      End If
      xTableAndDataSetName += String.Format("{0}{1}", strDataSetName, pv_DataTable.TableName)
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Cannot write schema twice, otherwise, "cannot load dataset", bug.
  ''' </summary>
  ''' <param name="pv_DataTable"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xLogSchema(pv_DataTable As DataTable) As String
    xLogSchema = ""
    Dim dt As DataTable
    Dim strPkColumns As String
    Dim dc As DataColumn
    Dim dr As DataRow
    Try
      strPkColumns = xColumnNamesPK(pv_DataTable)
      xLogSchema += String.Format("{0}: {1}{2}", "SqlColumnsPK", strPkColumns, Environment.NewLine)
      dt = New DataTable("SchemaInfo")
      With dt
        .Columns.Add("Ordinal", GetType(Integer))
        .Columns.Add("ColumnName", GetType(String))
        .Columns.Add("DataType", GetType(String))
        .Columns.Add("MaxLength", GetType(Integer))
        .Columns.Add("AllowDBNull", GetType(Boolean))
        .Columns.Add("Unique", GetType(Boolean))
        .Columns.Add("PrimaryKey", GetType(Boolean))
        For Each dc In pv_DataTable.Columns
          dr = dt.NewRow
          dr.Item("Ordinal") = dc.Ordinal
          dr.Item("ColumnName") = dc.ColumnName
          dr.Item("DataType") = dc.DataType.ToString
          dr.Item("MaxLength") = dc.MaxLength.ToString
          dr.Item("AllowDBNull") = dc.AllowDBNull.ToString
          dr.Item("Unique") = dc.Unique.ToString
          dr.Item("PrimaryKey") = pv_DataTable.PrimaryKey.Contains(dc).ToString
          .Rows.Add(dr)
        Next
      End With
      xLogSchema += xLog(dt, "", False, True)
      dt = Nothing
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Appends rows to filePath.  Good for testing memory tables.
  ''' </summary>
  ''' <param name="pv_DataTable"></param>
  ''' <param name="pv_boolShowRowState"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xLogRows(pv_DataTable As DataTable, Optional pv_boolShowRowState As Boolean = False) As String
    xLogRows = ""
    Dim intMaxLength As Integer
    Dim strValue As String
    Dim intValueLength As Integer
    Dim rowState As DataRowState
    Dim strFmt As String
    Dim rowText As String
    Dim rowstateText As String
    Dim dc As DataColumn
    Dim dr As DataRow
    Try
      'Iterate through every column, get the MaxLength property and insert into format text column val.
      Using dt As DataTable = pv_DataTable.Copy
        strFmt = ""
        For Each dc In dt.Columns
          intMaxLength = dc.ColumnName.Length
          Select Case Type.GetTypeCode(dc.DataType)
            Case TypeCode.Char, TypeCode.String
              'Iterate through every column value to get the MaxLength specs and set the nezy column property.
              For Each dr In dt.Rows
                intValueLength = 0
                rowState = dr.RowState
                If dc.ReadOnly = True Then
                  intValueLength = 0
                  strValue = dr(dc.ColumnName).ToString.Trim
                  intValueLength = strValue.Length
                  rowState = dr.RowState
                  If intValueLength > intMaxLength Then
                    intMaxLength = intValueLength
                  End If
                ElseIf Not dr.RowState = DataRowState.Deleted Then
                  strValue = dr(dc.ColumnName).ToString.Trim
                  'remove returns and other crap from strings.
                  strValue = strValue.Replace(Convert.ToChar(13), " ")
                  strValue = strValue.Replace(Convert.ToChar(10), " ")
                  dr(dc.ColumnName) = strValue.Trim
                  intValueLength = strValue.Length
                  dr.AcceptChanges()
                  Select Case rowState
                    Case DataRowState.Added
                      dr.SetAdded()
                    Case DataRowState.Modified
                      dr.SetModified()
                  End Select
                End If
                If intValueLength > intMaxLength Then
                  intMaxLength = intValueLength
                End If
              Next dr
              dc.MaxLength = intMaxLength
              If Not String.IsNullOrEmpty(strFmt) Then
                strFmt += " "
              End If
              strFmt += "{" & dc.Ordinal & "," & (-intMaxLength).ToString & "}"
            Case TypeCode.DateTime
              If intMaxLength < 22 Then intMaxLength = 22
              If Not String.IsNullOrEmpty(strFmt) Then
                strFmt += " "
              End If
              strFmt += "{" & dc.Ordinal & "," & (-intMaxLength).ToString & "}"
            Case Else
              If intMaxLength < 10 Then intMaxLength = 10
              If Not String.IsNullOrEmpty(strFmt) Then
                strFmt += " "
              End If
              strFmt += "{" & dc.Ordinal & "," & intMaxLength.ToString & "}"
          End Select
        Next dc

        If pv_boolShowRowState Then
          xLogRows += "RowState".PadRight(10, " "c) & String.Format(strFmt, xColumnNames(dt).Split(CChar(",")))
        Else
          xLogRows += String.Format(strFmt, xColumnNames(dt).Split(CChar(",")))
        End If


        xLogRows += Environment.NewLine
        For Each dr In dt.Rows
          rowstateText = dr.RowState.ToString
          rowText = ""

          Select Case dr.RowState
            Case DataRowState.Deleted
              rowText = String.Format(strFmt, xItemArrayOriginal(dr))
            Case Else
              rowText = String.Format(strFmt, dr.ItemArray)
          End Select
          If pv_boolShowRowState Then
            rowText = rowstateText.PadRight(10, " "c) & rowText
          End If
          xLogRows += rowText & Environment.NewLine
        Next

      End Using

    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_boolShowRowState", pv_boolShowRowState.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Logs passed datatable schema and rows to filespec. Good for testing memory tables.
  ''' </summary>
  ''' <param name="pv_DataTable"></param>
  ''' <param name="pv_strAddtionalTableInfo"></param>
  ''' <param name="pv_boolWriteSchema"></param>
  ''' <param name="pv_boolWriteRows"></param>
  ''' <param name="pv_boolShowRowState"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xLog(pv_DataTable As DataTable, pv_strAddtionalTableInfo As String, pv_boolWriteSchema As Boolean, pv_boolWriteRows As Boolean, Optional pv_boolShowRowState As Boolean = False) As String
    xLog = ""
    Try
      'Optional: Add datatable and dataset names and additional table information to text.
      xLog += xTableAndDataSetName(pv_DataTable) + Environment.NewLine
      If Not String.IsNullOrEmpty(pv_strAddtionalTableInfo) Then
        xLog += pv_strAddtionalTableInfo + Environment.NewLine
      End If

      'Optional: Add DataTable Schema information to text.
      If pv_boolWriteSchema Then
        xLog += xLogSchema(pv_DataTable) + Environment.NewLine
      End If

      If pv_boolWriteRows Then
        xLog += xLogRows(pv_DataTable, pv_boolShowRowState)
      End If
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_boolWriteSchema", pv_boolWriteSchema.ToString)
        .Data.Add("pv_boolWriteRows", pv_boolWriteRows.ToString)
        .Data.Add("pv_boolShowRowState", pv_boolShowRowState.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Build a new datatable grouping by pv_logic_arrayCols
  ''' </summary>
  ''' <param name="pv_DataTable"></param>
  ''' <param name="pv_strNewTableName"></param>
  ''' <param name="pv_strArrayCols"></param>
  ''' <param name="pv_strFilter"></param>
  ''' <param name="pv_strSort"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xToTable(pv_DataTable As DataTable, pv_strNewTableName As String, pv_strArrayCols() As String,
                           pv_strFilter As String, pv_strSort As String, pv_boolDistinct As Boolean) As DataTable
    Try
      Dim dv As New DataView(pv_DataTable, pv_strFilter, pv_strSort, DataViewRowState.CurrentRows)
      xToTable = dv.ToTable(pv_boolDistinct, pv_strArrayCols)
      xToTable.TableName = pv_strNewTableName
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_strNewTableName", pv_strNewTableName)
        .Data.Add("pv_strArrayCols", "...")
        .Data.Add("pv_strFilter", pv_strFilter)
        .Data.Add("pv_strSort", pv_strSort)
        .Data.Add("pv_boolDistinct", pv_boolDistinct.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  <Extension()>
  Public Function xToTableMerge(pv_DataTable1 As DataTable, pv_DataTable2 As DataTable, pv_strArrayCols_dt1() As String, pv_strArrayCols_dt2() As String,
                                pv_strNewTableName As String, pv_strNewColumnNames As String, pv_boolDistinct As Boolean) As DataTable
    xToTableMerge = Nothing
    Dim dtOut As DataTable
    Dim dt1 As DataTable
    Dim dt2 As DataTable
    Dim newDR As DataRow
    Try

      dt1 = xToTable(pv_DataTable1, "", pv_strArrayCols_dt1, "", "", pv_boolDistinct)
      dt2 = xToTable(pv_DataTable2, "", pv_strArrayCols_dt2, "", "", pv_boolDistinct)

      'copy structure from dt1.
      dtOut = dt1.Clone
      dtOut.TableName = pv_strNewTableName

      'copy first table rows to new table.
      Dim dr1 As DataRow
      For Each dr1 In dt1.Rows
        newDR = dtOut.NewRow
        Dim dc As DataColumn
        For Each dc In dtOut.Columns
          newDR.Item(dc.Ordinal) = If(IsDBNull(dr1.Item(dc.Ordinal)), dr1.Item(dc.Ordinal), dr1.Item(dc.Ordinal).ToString.Trim)
        Next
        dtOut.Rows.Add(newDR)
      Next
      dtOut.AcceptChanges()

      'copy second table rows to new table.
      Dim dr2 As DataRow
      For Each dr2 In dt2.Rows
        newDR = dtOut.NewRow
        Dim dc As DataColumn
        For Each dc In dtOut.Columns
          newDR.Item(dc.Ordinal) = If(IsDBNull(dr2.Item(dc.Ordinal)), dr2.Item(dc.Ordinal), dr2.Item(dc.Ordinal).ToString.Trim)
        Next
        dtOut.Rows.Add(newDR)
      Next
      dtOut.AcceptChanges()

      'build and return a new datatable grouping by pv_strNewColumnNames.
      If pv_boolDistinct Then
        Dim dvOut As New DataView(dtOut, "", "", DataViewRowState.CurrentRows)
        xToTableMerge = dvOut.ToTable(True, pv_strNewColumnNames.Split(CChar(",")))
      Else
        xToTableMerge = dtOut
      End If

    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable1", pv_DataTable1.TableName.ToString)
        .Data.Add("pv_DataTable2", pv_DataTable2.TableName.ToString)
        .Data.Add("pv_strArrayCols_dt1", "...")
        .Data.Add("pv_strArrayCols_dt2", "...")
        .Data.Add("pv_strNewTableName", pv_strNewTableName)
        .Data.Add("pv_strNewColumnNames", pv_strNewColumnNames)
        .Data.Add("pv_boolDistinct", pv_boolDistinct.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' This function should provides similar behavior to xToTableMerge above. However, 
  ''' it outputs all columns where xToTableMerge outputs a subset of columns specified
  ''' in pv_strNewColumnNames.
  ''' </summary>
  ''' <param name="pv_DataTable1"></param>
  ''' <param name="pv_DataTable2"></param>
  ''' <param name="pv_strNewTableName"></param>
  ''' <param name="pv_boolExcludeDeletedRows"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xToTableMerge(pv_DataTable1 As DataTable, pv_DataTable2 As DataTable, pv_strNewTableName As String, pv_boolExcludeDeletedRows As Boolean) As DataTable
    xToTableMerge = Nothing
    Dim dtTemp As DataTable = Nothing
    Try
      'Deleted rows add clutter, so we exclude them by default.
      'Note: If we change our purge strategy then we will need to change this method.
      dtTemp = pv_DataTable1.Clone
      dtTemp.Merge(pv_DataTable1)
      dtTemp.Merge(pv_DataTable2)
      Dim dvOut As New DataView(dtTemp, "", xColumnNamesPK(pv_DataTable1), If(pv_boolExcludeDeletedRows, DataViewRowState.CurrentRows, DataViewRowState.CurrentRows Or DataViewRowState.Deleted))
      xToTableMerge = dvOut.ToTable
      xToTableMerge.TableName = pv_strNewTableName
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable1", pv_DataTable1.TableName.ToString)
        .Data.Add("pv_DataTable2", pv_DataTable2.TableName.ToString)
        .Data.Add("pv_strNewTableName", pv_strNewTableName)
        .Data.Add("pv_boolExcludeDeletedRows", pv_boolExcludeDeletedRows.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    Finally
      dtTemp.Dispose()
    End Try
  End Function

  <Extension()>
  Public Function xCloneWithData(pv_DataTable As DataTable, pv_strNewTableName As String, pv_strFilter As String, pv_strSort As String) As DataTable
    Dim drs() As DataRow
    Dim dr As DataRow
    Dim dt As DataTable
    Try
      dt = pv_DataTable.Clone
      drs = pv_DataTable.Select(pv_strFilter, pv_strSort)
      For Each dr In drs
        dt.ImportRow(dr)
      Next
      dt.TableName = pv_strNewTableName
      Return dt

    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_strNewTableName", pv_strNewTableName)
        .Data.Add("pv_strFilter", pv_strFilter)
        .Data.Add("pv_strSort", pv_strSort)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Purpose: Provides a lookup retrieval on one value from a file in memory.
  ''' Input:   A data table in memory (passed).
  '''          Check it readonly dt.
  ''' Throws Error:
  '''           1. If no row is found and pv_IsLookupRequired = True
  '''           2. If more than one record is found in memory dt.
  ''' Usage: xNanpCategory = FileValueLookup(pv_DataTable, pv_strColumnSuffix, pv_strFilter)
  ''' </summary>
  ''' <param name="pv_DataTable">Caller's data table.</param>
  ''' <param name="pv_strColumnName">Column in table for which we want to retrieve a value</param>
  ''' <param name="pv_strFilter">Criteria for retreiving row in dt.</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xGetDataTableLookupValue(pv_DataTable As DataTable, pv_strColumnName As String, pv_strFilter As String, pv_boolThrowErrorOnNotFound As Boolean) As String
    Dim drs() As DataRow
    Dim lngRows As Long
    xGetDataTableLookupValue = ""
    Try
      drs = pv_DataTable.Select(pv_strFilter)
      lngRows = drs.Length
      Select Case lngRows
        Case 1
          xGetDataTableLookupValue = drs(0).Item(pv_strColumnName).ToString
        Case Is < 1
          If pv_boolThrowErrorOnNotFound Then
            Throw New ArgumentException("Lookup value not found.")
          End If
        Case Is > 1
          Throw New ArgumentException(String.Format("Only one row should be returned.  {0} rows found.", lngRows))
      End Select
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTable", pv_DataTable.TableName.ToString)
        .Data.Add("pv_strColumnName", pv_strColumnName)
        .Data.Add("pv_strFilter", pv_strFilter)
        .Data.Add("pv_boolThrowErrorOnNotFound", pv_boolThrowErrorOnNotFound.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Copy rows in input data table to output datable.
  ''' </summary>
  ''' <param name="pv_DataTableFrom"></param>
  ''' <param name="pv_DataTableTo"></param>
  ''' <remarks>BEWARE: This procedure will fail if new columns are added.</remarks>
  <Extension()>
  Public Sub xCopyRows(pv_DataTableFrom As DataTable, pv_DataTableTo As DataTable)
    Dim dr2 As DataRow
    Dim dr1 As DataRow
    Try
      For Each dr1 In pv_DataTableFrom.Rows
        dr2 = pv_DataTableTo.NewRow
        dr2.ItemArray = dr1.ItemArray
        pv_DataTableTo.Rows.Add(dr2)
      Next
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataTableFrom", pv_DataTableFrom.TableName.ToString)
        .Data.Add("pv_DataTableTo", pv_DataTableTo.TableName.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Sub

  <Extension()>
  Public Sub xCopyRowsFrom(ByVal pv_TableTo As DataTable, ByVal pv_TableFrom As DataTable, ByVal pv_Filter As String, ByVal pv_OrderBy As String, ByVal pv_ClearDestFirst As Boolean)
    'Add rows to DestTable from SrcTable
    Try
      If pv_ClearDestFirst Then
        pv_TableTo.Clear()
      End If

      Dim drs() As DataRow = pv_TableFrom.Select(pv_Filter, pv_OrderBy)
      Dim drTo As DataRow
      Dim drFrom As DataRow
      For Each drFrom In drs
        drTo = pv_TableTo.NewRow
        drTo.ItemArray = drFrom.ItemArray
        pv_TableTo.Rows.Add(drTo)
      Next

    Catch ex As Exception
      With ex
        .Data.Add("pv_TableTo", pv_TableTo.TableName.ToString)
        .Data.Add("pv_TableFrom", pv_TableFrom.TableName.ToString)
        .Data.Add("pv_Filter", pv_Filter)
        .Data.Add("pv_OrderBy", pv_OrderBy)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Sub


#End Region

#Region "DATAROW Functions"

  ''' <summary>
  ''' Build ItemArray format strings based on column datatype and length.
  ''' </summary>
  ''' <param name="pv_DataColumn"></param>
  ''' <param name="pv_intOrdinal"></param>
  ''' <param name="pv_strTextDelim"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xFormatString(pv_DataColumn As DataColumn, pv_intOrdinal As Integer, pv_strTextDelim As Char) As String
    Try
      xFormatString = ""
      Select Case Type.GetTypeCode(pv_DataColumn.DataType)
        Case TypeCode.Char, TypeCode.String, TypeCode.DateTime
          xFormatString = pv_strTextDelim & "{" & pv_intOrdinal & "}" & pv_strTextDelim
        Case TypeCode.Boolean, TypeCode.Byte, TypeCode.Char, TypeCode.Decimal, TypeCode.Double,
          TypeCode.Int16, TypeCode.Int32, TypeCode.Int64,
          TypeCode.SByte, TypeCode.Single, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
          xFormatString = "{" & pv_intOrdinal & "}"
        Case Else
          Throw New ArgumentException(String.Format("No code path for system type: {0}, typecode: {1}", pv_DataColumn.DataType.FullName, Type.GetTypeCode(pv_DataColumn.DataType).ToString))

      End Select
    Catch ex As Exception
      With ex
        .Data.Add("pv_DataColumn", pv_DataColumn.ColumnName.ToString)
        .Data.Add("pv_intOrdinal", pv_intOrdinal.ToString)
        .Data.Add("pv_strTextDelim", pv_strTextDelim)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Get the delimiter for SQL statements.
  ''' </summary>
  ''' <param name="pv_DataColumn"></param>
  ''' <param name="pv_IsMsAccess"></param>
  ''' <returns>value should assume "" for types that do not fall into the Case statement.</returns>
  ''' <remarks>
  ''' (132 = CDbl(Type.GetTypeCode(pv_DataColumn.DataType)))
  ''' Copied from: MyPkgMan_Core.MyDbCommand.GetSqlDelimiter.
  ''' </remarks>
  <Extension()>
  Public Function xSqlDelimiter(pv_DataColumn As DataColumn, pv_IsMsAccess As Boolean) As String
    xSqlDelimiter = ""
    Try

      'Only String datatypes will have a delimiter.
      Select Case Type.GetTypeCode(pv_DataColumn.DataType)
        Case TypeCode.Char, TypeCode.String
          xSqlDelimiter = "'"
        Case TypeCode.DateTime
          If pv_IsMsAccess Then
            xSqlDelimiter = "#"
          Else
            xSqlDelimiter = "'"
          End If
      End Select


    Catch ex As Exception
      With ex
        .Data.Add("pv_DataColumn", pv_DataColumn.ColumnName.ToString)
        .Data.Add("pv_IsMsAccessDb", pv_IsMsAccess.ToString)
        Throw New Exception(xGetExceptionInfo(ex))
      End With
    End Try
  End Function

  ''' <summary>
  ''' Build a ItemArray for the primary key values only based on the passed rowstate.
  ''' </summary>
  ''' <param name="pv_DataRow"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xPkValues(pv_DataRow As DataRow) As Object()
    Dim objPkValues() As Object
    Dim intCurrent As Integer
    Dim objRowState As DataRowState
    Try
      ReDim objPkValues(pv_DataRow.Table.PrimaryKey.Length - 1)
      intCurrent = 0
      objRowState = pv_DataRow.RowState
      'Build pk array based on row state.
      For Each dcPk As DataColumn In pv_DataRow.Table.PrimaryKey
        Select Case objRowState
          Case DataRowState.Added
            objPkValues(intCurrent) = pv_DataRow(dcPk.ColumnName, DataRowVersion.Current)
          Case DataRowState.Modified, DataRowState.Deleted
            objPkValues(intCurrent) = pv_DataRow(dcPk.ColumnName, DataRowVersion.Original)
          Case Else
            Throw New ArgumentException(String.Format("No codepath exists for rowstate: {0}.", objRowState))
        End Select
        intCurrent += 1
      Next dcPk
    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
    Return objPkValues
  End Function

  ''' <summary>
  ''' Build a where clause.
  ''' </summary>
  ''' <param name="pv_DataRow"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xPkFilterString(pv_DataRow As DataRow) As String
    Dim strColumns As String
    Dim intCurrent As Integer
    xPkFilterString = ""
    Try
      strColumns = ""
      intCurrent = 0
      For Each dc As DataColumn In pv_DataRow.Table.PrimaryKey
        If Not String.IsNullOrEmpty(strColumns) Then
          strColumns += " AND "
        End If
        strColumns += String.Format("{0} = {1}", dc.ColumnName, xFormatString(dc, intCurrent, "'"c))
        intCurrent += 1
      Next
      'Quotes in text values are doubled so that they do not end the value.
      xPkFilterString = String.Format(strColumns, xPkValues(pv_DataRow).Select(Function(v) If(TypeOf v Is String, CStr(v).Replace("'", "''"), v)).ToArray())
    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
  End Function

  ''' <summary>
  ''' Returns the original values of the items in the array. Provided because ByRow function
  ''' does not work correctly on deleted rows.
  ''' </summary>
  ''' <param name="pv_DataRow"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function xItemArrayOriginal(pv_DataRow As DataRow) As Object()
    Dim objOriginalArray() As Object
    Dim intCurrent As Integer
    Try
      ReDim objOriginalArray(pv_DataRow.Table.Columns.Count - 1)
      intCurrent = 0
      For Each dc As DataColumn In pv_DataRow.Table.Columns
        objOriginalArray(intCurrent) = pv_DataRow(dc.ColumnName, DataRowVersion.Original)
        intCurrent += 1
      Next dc
    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
    Return objOriginalArray
  End Function

  ''' <summary>
  ''' Build string to be used in INSERT statement for SQL Server and Ms Access.
  ''' </summary>
  ''' <param name="pv_DataRow"></param>
  ''' <param name="pv_DataTable"></param>
  ''' <param name="pv_IsMsAccess"></param>
  ''' <param name="pv_SqlTableName"></param>
  ''' <returns></returns>
  ''' <remarks>Do not call this function with MPMCoreMem!</remarks>
  <Extension()>
  Public Function xGetSqlInsertStatement(pv_DataRow As DataRow, pv_DataTable As DataTable, pv_IsMsAccess As Boolean, pv_SqlTableName As String) As String
    xGetSqlInsertStatement = ""
    Try
      Dim strColumnName As String ' Column name
      Dim strSqlCmd As StringBuilder ' Update statement for dt
      Dim strSqlColumns As StringBuilder ' Where values for dt update.
      Dim strSqlDelim As String ' dt value delimiter
      Dim strSqlValues As StringBuilder
      Dim strTempColumn As String


      'Initialize.
      strSqlCmd = New StringBuilder("")
      strSqlColumns = New StringBuilder("")
      strSqlValues = New StringBuilder("")

      For Each dc As DataColumn In pv_DataTable.Columns
        strColumnName = dc.ColumnName

        'MS ACCESS requires [MEMO] to distinguish field from MEMO datatype.
        If strColumnName.ToUpper = "MEMO" And pv_IsMsAccess = True Then
          strColumnName = String.Format("[{0}]", strColumnName)
        End If

        strSqlDelim = xSqlDelimiter(dc, pv_IsMsAccess)
        If Not pv_DataRow(dc) Is DBNull.Value Then

          If strSqlColumns.Length > 0 Then
            strSqlColumns.Append(","c)
          End If

          If strSqlValues.Length > 0 Then
            strSqlValues.Append(","c)
          End If

          strSqlColumns.Append(strColumnName)
          'Numbers and dates are written the same way whatever the machine's culture.
          strTempColumn = Convert.ToString(pv_DataRow(dc), Globalization.CultureInfo.InvariantCulture)

          'Replace all "'" with "''" so SQL server doesn't think that quotes are terminators.
          If strSqlDelim = "'" Then
            strTempColumn = strTempColumn.Replace("'", "''")
          End If

          strSqlValues.Append(strSqlDelim)
          strSqlValues.Append(strTempColumn)
          strSqlValues.Append(strSqlDelim)

        End If 'DBnull.
      Next dc
      If strSqlColumns.Length <= 0 Then
        Throw New ArgumentException("Cannot build insert statment with all null values.")
      End If

      'Build the command.
      strSqlCmd.AppendFormat("INSERT INTO {0} ({1}) VALUES ({2})", pv_SqlTableName, strSqlColumns, strSqlValues)
      xGetSqlInsertStatement = strSqlCmd.ToString

    Catch ex As Exception
      Throw New Exception(xGetExceptionInfo(ex))
    End Try
  End Function


#End Region

End Module
