Public Class CmdLineArg

  Public Name As String
  Public Value As String
  Public Sub New()

  End Sub

End Class
''' <summary>
''' This inherits the helper with itself as T, so its own public fields can be logged, cloned or
''' prompted like any settings class.
''' </summary>
Public Class CmdLineArgs
  Inherits CGeneric(Of CmdLineArgs)

  Public ReadOnly CmdLine As String
  Public ReadOnly DelimitedArgs As String
  Public ReadOnly ArgNames As String
  Public ReadOnly Delim As Char
  Public ReadOnly CmdLineArgsIsOptional As Boolean
  Public ReadOnly CmdLineArgsIsEmpty As Boolean
  Public ReadOnly SkipCmdLineArgs As Boolean
  Public ReadOnly ArgsExpected As Int32
  Public ReadOnly ArgsReceived As Int32

  ''' <summary>
  ''' The same list is returned, in ArgNames order, so callers can change its contents.
  ''' </summary>
  Public ReadOnly Property Arguments As List(Of CmdLineArg)
    Get
      Return _Args
    End Get
  End Property
  Private _Args As List(Of CmdLineArg) = New List(Of CmdLineArg)
  Public Shared Function GetFromDelimitedString( pv_DelimitedArgs As String,
                                                 pv_DelimitedArgNames As String,
                                                 pv_Delimiter As Char,
                                                 Optional pv_CmdLineArgsIsOptional As Boolean = False) As CmdLineArgs

    Dim lv_CmdLineArgs As CmdLineArgs = Nothing

    Try

      ' The empty first element makes the constructor join without spaces, so CmdLine equals the
      ' delimited string and DelimitedArgs receives it. Example: ("1|2", "a|b", "|"c) yields a=1 and b=2.
      lv_CmdLineArgs = New CmdLineArgs( New String() {"", pv_DelimitedArgs},
                                        pv_DelimitedArgNames,
                                        pv_Delimiter,
                                        pv_CmdLineArgsIsOptional)

    Catch ex As System.Exception
      ex.Data.Add("pv_DelimitedArgs", pv_DelimitedArgs)
      ex.Data.Add("pv_DelimitedArgNames", pv_DelimitedArgNames)
      ex.Data.Add("pv_Delimiter", pv_Delimiter)
      ex.Data.Add("pv_CommandLineIsOptional", pv_CmdLineArgsIsOptional)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

    Return lv_CmdLineArgs

  End Function
  ''' <summary>
  ''' Catches & outputs raw command line (pv_CommandLineArgs)
  ''' used to invoke command line process.  Validates expected
  ''' command line args (specified by pv_ArgumentNames pv_Delimiter)
  ''' vs received command line args (split based on pv_CommandLineArgs).
  ''' Populates property 'ParsedCmdLineArgs' using tokens derived from
  ''' pv_ArgumentNames.
  ''' </summary>
  ''' <param name="pv_CmdLineArgs">Raw command line, when specified, all args separated by a space (thus no spaces allowed within args): ie program a=argA b=argB c=argC</param>
  ''' <param name="pv_ArgumentNames">Specify delimited command line argument names</param>
  ''' <param name="pv_Delimiter">Delimiters used to break apart pv_CmdLineArgs and pv_ArgumentNames</param>
  ''' <param name="pv_CmdLineArgsIsOptional">In case cmdline may be left blank</param>
  Public Sub New( pv_CmdLineArgs As String(),
                  pv_ArgumentNames As String,
                  pv_Delimiter As Char,
                  Optional pv_CmdLineArgsIsOptional As Boolean = False)

    Dim lv_ArgNames(), lv_ArgVals() As String
    Dim lv_ArgName, lv_ArgVal As String
    Dim i As Int32

    Try

      ' CmdLine is built before validation so the catch can record it. With fewer than two
      ' elements it stays Nothing.
      If pv_CmdLineArgs.Length > 1 Then
        If pv_CmdLineArgs(0) <> "" Then
          Me.CmdLine = String.Join(" ", pv_CmdLineArgs)
        Else
          Me.CmdLine = String.Join("", pv_CmdLineArgs)
        End If
      End If

      Me.DelimitedArgs = ""
      Me.ArgNames = pv_ArgumentNames
      Me.Delim = pv_Delimiter
      Me.CmdLineArgsIsOptional = pv_CmdLineArgsIsOptional

      ' Element 1 must hold all values as one token. More than two elements are rejected, and
      ' fewer leave DelimitedArgs empty.
      If pv_CmdLineArgs.Length = 2 Then
        Me.DelimitedArgs = pv_CmdLineArgs(1)
      ElseIf pv_CmdLineArgs.Length > 2 Then
        Throw New System.Exception("Invalid cmd line arguments format.  Delimited arguments cannot have spaces.")
      End If
      Me.CmdLineArgsIsEmpty = String.IsNullOrWhiteSpace(Me.DelimitedArgs)

      ' A whitespace-only value counts as empty. Skipping bypasses the count check and gives every
      ' named argument the value "".
      Me.SkipCmdLineArgs = (Me.CmdLineArgsIsOptional) And (Me.CmdLineArgsIsEmpty)
      If (Not Me.CmdLineArgsIsOptional) And (Me.CmdLineArgsIsEmpty) Then
        Throw New System.Exception("CmdLine arguments were not specified as optional and no arguments were provided.")
      End If

      lv_ArgNames = Me.ArgNames.Split(New Char() {Me.Delim})
      lv_ArgVals = Me.DelimitedArgs.Split(New Char() {Me.Delim})

      Me.ArgsExpected = lv_ArgNames.Length
      Me.ArgsReceived = lv_ArgVals.Length
      ' Example: names "a|b|c" against values "1|2" give 3 versus 2 and throw.
      If (Not Me.SkipCmdLineArgs) And (Me.ArgsExpected <> Me.ArgsReceived) Then
        Throw New ArgumentException(String.Format("Incorrect number of command line arguments.  Expected {0}. Received{1}.", Me.ArgsExpected, Me.ArgsReceived))
      End If

      For i = 0 To lv_ArgNames.Length - 1

        lv_ArgName = lv_ArgNames(i)
        lv_ArgVal = If(Me.SkipCmdLineArgs, "", lv_ArgVals(i))

        _Args.Add( New CmdLineArg() With { .Name = lv_ArgName,
                                           .Value = lv_ArgVal})


      Next

    Catch ex As System.Exception
      ex.Data.Add("pv_CommandLine", Me.CmdLine)
      ex.Data.Add("pv_ArgumentNames", pv_ArgumentNames)
      ex.Data.Add("pv_Delimiter", pv_Delimiter)
      ex.Data.Add("pv_CommandLineIsOptional", pv_CmdLineArgsIsOptional)
      Throw New System.Exception(xGetExceptionInfo(ex, ""))
    End Try

  End Sub

End Class
