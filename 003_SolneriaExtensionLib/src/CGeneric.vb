' Builds, fills and reports on objects of a type T by reflecting over that type's public fields,
' matching each field to an input by name or position. Instances are filled from an XML file's
' root child elements, from a CmdLineArgs list of name/value pairs, from an ordered delimited
' string, or from a DataRow. Text is turned into the field's type by
' GetObjectValueFromStringForClassMember. Values can be written out as a formatted log, shown in a
' Yes/No dialog, or added as a row to a DataTable built by CreateDataTable. Every method adds its
' inputs to the exception's Data and rethrows a new exception built by xGetExceptionInfo.
Imports System.IO
Imports System.Xml
Imports System.Data
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The factory methods cast the new T to CGeneric(Of T), so T must derive from this class, as
''' CmdLineArgs does with CGeneric(Of CmdLineArgs).
''' </summary>
Public Class CGeneric(Of T As Class)

  ''' <summary>
  ''' Shared layout settings for GetValuesLog and GetMemberValueLogString. ValuesFormat left-pads
  ''' the name and type to 50 characters each. ValuesHeader fills its three slots.
  ''' </summary>
  Friend Class Common
    Public Const ValuesFormatShort As String = "[{0}]: {1}"
    Public Const ValuesFormat As String = "{0,-50} {1,-50} {2}"
    Public Shared ValuesHeader() As String = {"Member Name", "Type", "Value"}
    Public Shared ValuesInfoSeparator As String = New String("="c, 180)
  End Class
  Public Shared Function CreateFromXmlFile(pv_XmlFilepath As String) As CGeneric(Of T)

    Dim lv_CGeneric As CGeneric(Of T) = Nothing

    Try

      ' Activator needs a parameterless constructor on T. Any failure, including a failed cast, is
      ' rethrown with the file path added to Data.
      lv_CGeneric = CType(Activator.CreateInstance(GetType(T)), CGeneric(Of T))
      lv_CGeneric.LoadFromXmlFilepath(pv_XmlFilepath)

    Catch ex As System.Exception
      ex.Data.Add("pv_XmlFilepath", pv_XmlFilepath)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

    Return lv_CGeneric

  End Function
  Public Shared Function CreateFromCmdLine(pv_CmdLineArgs As CmdLineArgs) As CGeneric(Of T)

    Dim lv_CGeneric As CGeneric(Of T) = Nothing

    Try

      lv_CGeneric = CType(Activator.CreateInstance(GetType(T)), CGeneric(Of T))
      lv_CGeneric.LoadFromCmdLineArgs(pv_CmdLineArgs)

    Catch ex As System.Exception
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

    Return lv_CGeneric

  End Function
  ''' <summary>
  ''' Columns are matched to fields by name, ignoring case, and columns with no matching field are
  ''' skipped. Each value is stored with ToString, so a matched field must accept a String value, or
  ''' SetValue throws.
  ''' </summary>
  Public Shared Function CreateFromDatarow(pv_Datarow As DataRow) As T

    Dim lv_InstanceOfT As T
    Dim lv_Col As DataColumn
    Dim lv_FldInfo As FieldInfo

    Try

      ' If T has no public parameterless constructor, GetConstructor returns Nothing, and Invoke
      ' then throws, which the Catch rethrows.
      lv_InstanceOfT = CType(GetType(T).GetConstructor(New System.Type() {}).Invoke(New Object() {}), T)

      For Each lv_Col In pv_Datarow.Table.Columns
        For Each lv_FldInfo In GetType(T).GetFields
          If lv_FldInfo.Name.ToUpper = lv_Col.ColumnName.ToUpper Then
            lv_FldInfo.SetValue(lv_InstanceOfT, pv_Datarow(lv_Col.ColumnName).ToString)
            Exit For
          End If
        Next
      Next

    Catch ex As System.Exception
      ex.Data.Add("T", GetType(T).ToString)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

    Return lv_InstanceOfT

  End Function
  ''' <summary>
  ''' Makes one column per public field, with the field's name and type. The table is named after
  ''' T's full type name. AddToDataTable fills rows by these same column names.
  ''' </summary>
  Public Shared Function CreateDataTable() As DataTable

    Dim lv_DT As DataTable = Nothing
    Dim lv_ColName As String
    Dim lv_fldType As Type
    Dim lv_FldInfo As FieldInfo

    Try

      lv_DT = New DataTable(GetType(T).ToString)

      For Each lv_FldInfo In GetType(T).GetFields
        lv_ColName = lv_FldInfo.Name
        lv_fldType = lv_FldInfo.FieldType
        lv_DT.Columns.Add(lv_ColName, lv_fldType)
      Next

    Catch ex As System.Exception
      ex.Data.Add("T", GetType(T).ToString)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

    Return lv_DT

  End Function
  ''' <summary>
  ''' Example: a field Port of type System.Int32 with value 80 gives "[Port]: 80" in the short
  ''' format. The long format gives three padded columns.
  ''' </summary>
  Private Shared Function GetMemberValueLogString( pv_UseValuesFormatShort As Boolean, 
                                                  pv_MemberName As String, 
                                                  pv_MemberType As String,
                                                  pv_MemberValue As String) As String
    Dim lv_String As String = ""

    Try

      If pv_UseValuesFormatShort Then
        lv_String &= String.Format(Common.ValuesFormatShort, pv_MemberName, pv_MemberValue)
      Else
        lv_String &= String.Format(Common.ValuesFormat, pv_MemberName, pv_MemberType, pv_MemberValue)
      End If

    Catch ex As System.Exception
      ex.Data.Add("pv_UseValuesFormatShort", pv_UseValuesFormatShort)
      ex.Data.Add("pv_MemberName", pv_MemberName)
      ex.Data.Add("pv_MemberType", pv_MemberType)
      ex.Data.Add("pv_MemberValue", pv_MemberValue)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

    Return lv_String

  End Function
  ''' <summary>
  ''' The new instance has default values until CopyTo overwrites each public field.
  ''' </summary>
  Public Function Clone() As T

    Dim lv_InstanceOfT As T

    Try

      ' create instance of T type object:
      lv_InstanceOfT = CType(GetType(T).GetConstructor(New System.Type() {}).Invoke(New Object() {}), T)

      ' copy field values to new object instance:
      CopyTo(lv_InstanceOfT)

    Catch ex As System.Exception
      ex.Data.Add("T", Me.GetType.ToString)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

    Return lv_InstanceOfT

  End Function
  ''' <summary>
  ''' Fields are read from the runtime type of Me, so the target must have the same public fields.
  ''' Reference-type fields end up pointing at the same objects in both instances.
  ''' </summary>
  Public Sub CopyTo(pv_InstanceOfT As T)

    Dim lv_FldInfo As FieldInfo

    Try

      For Each lv_FldInfo In Me.GetType().GetFields()
        If lv_FldInfo Is Nothing Then Continue For
        lv_FldInfo.SetValue(pv_InstanceOfT, lv_FldInfo.GetValue(Me))
      Next

    Catch ex As System.Exception
      ex.Data.Add("T", Me.GetType.ToString)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

  End Sub
  Public Sub LoadFromXmlFilepath( ByVal pv_Filepath As String )

    Dim lv_XmlNode As XmlNode
    Dim lv_XmlDoc As XmlDocument
    Dim lv_XmlChildNode As XmlNode
    Dim lv_FldInfo As FieldInfo

    Try

      If Not File.Exists(pv_Filepath) Then
        Throw New ArgumentException("pv_Filepath does not exist.")
      End If

      ' read configuration file:
      lv_XmlDoc = New XmlDocument()
      ' With no resolver, external DTDs and entities referenced by the file are not fetched while
      ' it loads.
      lv_XmlDoc.XmlResolver = Nothing
      lv_XmlDoc.Load(pv_Filepath)
      lv_XmlNode = lv_XmlDoc.DocumentElement

      ' Each child node of the root is matched by name, ignoring case, to one field. Nodes with no
      ' matching field, such as comments, are skipped. Fields with no element keep their current
      ' value. If an element name repeats, the last one wins.
      For Each lv_XmlChildNode In lv_XmlNode

        For Each lv_FldInfo In Me.GetType().GetFields()

          If lv_FldInfo.Name.ToUpper = lv_XmlChildNode.Name.ToUpper Then

            lv_FldInfo.SetValue(Me, GetObjectValueFromStringForClassMember(lv_FldInfo, lv_XmlChildNode.InnerText.ToString))
            Exit For

          End If

        Next

      Next

    Catch ex As System.Exception
      ex.Data.Add("T", Me.GetType.ToString)
      ex.Data.Add("pv_Filepath", pv_Filepath)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

  End Sub
  Public Sub LoadFromCmdLineArgs(pv_CmdLineArgs As CmdLineArgs)

    Dim lv_FieldInfo As FieldInfo

    Try

      ' Arguments holds the name/value pairs built by the CmdLineArgs constructor. A name with no
      ' matching field is ignored.
      For Each lv_arg In pv_CmdLineArgs.Arguments

        For Each lv_FieldInfo In Me.GetType().GetFields

          If lv_FieldInfo.Name.ToUpper = lv_arg.Name.ToUpper Then

            lv_FieldInfo.SetValue(Me, GetObjectValueFromStringForClassMember(lv_FieldInfo, lv_arg.Value))
            Exit For

          End If

        Next

      Next

    Catch ex As System.Exception
      ex.Data.Add("T", Me.GetType.ToString)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

  End Sub
  Public Sub LoadFromOrderedDelimitedString(pv_OrderedDelimitedString As String,
                                            pv_Delim As Char)

    Dim lv_Tokens() As String
    Dim i, lv_ExpectedCnt, lv_TokensCnt As Int32
    Dim lv_FieldInfo As FieldInfo

    Try

      ' Values are assigned by position in GetFields order. For example, with fields A and B and
      ' delimiter "|"c, "x|y" sets A="x" and B="y". An empty string splits into one empty token.
      lv_Tokens = pv_OrderedDelimitedString.Split(New Char() {pv_Delim})

      lv_ExpectedCnt = Me.GetType().GetFields().Count
      lv_TokensCnt = lv_Tokens.Length

      ' The token count must equal the field count exactly, or no field is set.
      If lv_ExpectedCnt <> lv_TokensCnt Then
        Throw New ArgumentException(String.Format("Incorrect number of parsed command line arguments.  Expected {0}. Found{1}.", lv_ExpectedCnt, lv_TokensCnt))
      End If

      i = 0
      For Each lv_FieldInfo In Me.GetType().GetFields

        lv_FieldInfo.SetValue(Me, GetObjectValueFromStringForClassMember(lv_FieldInfo, lv_Tokens(i).ToString))
        i += 1

      Next

    Catch ex As System.Exception
      ex.Data.Add("T", Me.GetType.ToString)
      ex.Data.Add("pv_OrderedDelimitedString", pv_OrderedDelimitedString)
      ex.Data.Add("pv_Delim", pv_Delim)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

  End Sub
  ''' <summary>
  ''' output T member name, type and value info for each object member value
  ''' </summary>
  Public Function GetValuesLog(Optional ByVal pv_UseValuesFormatShort As Boolean = False) As String

    Dim lv_String As String = ""
    Dim lv_DidWriteLineForFld As Boolean
    Dim lv_FldInfo As FieldInfo
    Dim lv_MemberName, lv_MemberType, lv_MemberValueStr, lv_MemberValueStrParsed As String

    Try

      ' The long format adds a title, the separator lines and the column header. The short format
      ' is one line per field.
      If Not pv_UseValuesFormatShort Then
        lv_String &= $"Values for: {Me.GetType().ToString}" & Environment.NewLine
        lv_String &= Common.ValuesInfoSeparator & Environment.NewLine
        lv_String &= String.Format(Common.ValuesFormat, Common.ValuesHeader) & Environment.NewLine
        lv_String &= Common.ValuesInfoSeparator & Environment.NewLine
      End If


      For Each lv_FldInfo In Me.GetType().GetFields()

        lv_DidWriteLineForFld = False
        lv_MemberName = lv_FldInfo.Name
        lv_MemberType = lv_FldInfo.FieldType.ToString
        lv_MemberValueStr = ""

        Try
          ' A field holding Nothing makes ToString throw. That is caught here, so the line shows
          ' "<unknown>" and the loop goes on.
          lv_MemberValueStr = lv_FldInfo.GetValue(Me).ToString
          lv_MemberValueStrParsed = lv_MemberValueStr
        Catch ex As System.Exception
          lv_MemberValueStrParsed = "<unknown>"
        End Try

        If Not lv_DidWriteLineForFld Then
          lv_String &= GetMemberValueLogString(pv_UseValuesFormatShort, lv_MemberName, lv_MemberType, lv_MemberValueStrParsed) & Environment.NewLine
        End If

      Next

    Catch ex As System.Exception
      ex.Data.Add("T", Me.GetType.ToString)
      ex.Data.Add("pv_UseValuesFormatShort", pv_UseValuesFormatShort.ToString)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    Finally
      ' Finally closes the long-format block with a separator after the field lines.
      If Not pv_UseValuesFormatShort Then lv_String &= Common.ValuesInfoSeparator & Environment.NewLine
    End Try

    Return lv_String

  End Function
  Public Function UserAcceptsValuesPrompt(pv_MessageTitle As String) As Boolean

    Dim lv_DidUserAcceptValues As Boolean = False

    Try

      ' The short format keeps the dialog text to one "[name]: value" line per field. A choice
      ' other than Yes leaves the result False.
      Dim lv_Message As String = GetValuesLog(True)
      lv_Message &= "Press [Yes] to accept these parameters, [No] to decline..."

      If DialogResult.Yes = MessageBox.Show(lv_Message,
                                 pv_MessageTitle,
                                 MessageBoxButtons.YesNo,
                                 MessageBoxIcon.None,
                                 MessageBoxDefaultButton.Button1) Then

        lv_DidUserAcceptValues = True

      End If

    Catch ex As System.Exception
      ex.Data.Add("T", Me.GetType.ToString)
      ex.Data.Add("pv_MessageTitle", pv_MessageTitle)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

    Return lv_DidUserAcceptValues

  End Function
  Public Sub AddToDataTable(pv_DataTable As DataTable)

    Dim lv_DataRow As DataRow
    Dim lv_fldInfo As FieldInfo

    Try

      lv_DataRow = pv_DataTable.NewRow

      ' The table must have a column named for each public field, as CreateDataTable provides.
      ' Otherwise the indexer throws before the row is added.
      For Each lv_fldInfo In Me.GetType().GetFields

        lv_DataRow(lv_fldInfo.Name) = lv_fldInfo.GetValue(Me)

      Next

      ' add current instance to Generic DataTable:
      pv_DataTable.Rows.Add(lv_DataRow)
      ' AcceptChanges marks the new row and any other pending changes as Unchanged, so they no
      ' longer appear as Added.
      pv_DataTable.AcceptChanges()

    Catch ex As System.Exception
      ex.Data.Add("T", Me.GetType.ToString)
      ex.Data.Add("pv_DataTable", pv_DataTable)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

  End Sub
  ''' <summary>
  ''' Turns one text value into the field's type for the three load methods.
  ''' </summary>
  Private Shared Function GetObjectValueFromStringForClassMember(pv_fldInfo As FieldInfo, pv_StringValue As String) As Object

    Dim lv_valObject As Object = Nothing

    Try

      If pv_fldInfo.FieldType.IsEnum Then
        ' Enum.Parse accepts a member name or a numeric string and is case-sensitive here. Exit
        ' Try skips the general conversion below.
        lv_valObject = [Enum].Parse(pv_fldInfo.FieldType, pv_StringValue)
        Exit Try
      ElseIf pv_fldInfo.FieldType = GetType(Boolean) Then
        ' "Y" and "N" in any case, and "", are mapped to "True"/"False" first. Other text such as
        ' "true" goes to Convert.ChangeType, which parses Boolean text without regard to case.
        If pv_StringValue.ToUpper = "Y" Then pv_StringValue = "True"
        If pv_StringValue.ToUpper = "N" Or pv_StringValue.ToUpper = "" Then pv_StringValue = "False"
      End If

      ' For other types, Convert.ChangeType parses the text using the current culture. For
      ' example, "8080" becomes Int32 8080 for an Int32 field.
      lv_valObject = Convert.ChangeType(pv_StringValue, pv_fldInfo.FieldType)

    Catch ex As System.Exception
      ex.Data.Add("pv_fldInfo", pv_fldInfo.Name.ToString)
      ex.Data.Add("pv_StringValue", pv_StringValue)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

    Return lv_valObject

  End Function

End Class
