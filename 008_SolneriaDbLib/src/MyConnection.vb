Imports System.Data.Common
Imports System.Data.OleDb
Imports Solneria.ExtensionLib.ExtensionLib

Public Enum MyProviderModes
    Sql = 1     'System.Data.SqlClient
    Oledb = 2   'System.Data.OleDb
    Ibm = 3     'IBM i Access .NET provider (IBM.Data.DB2.iSeries)
End Enum

Public Enum MyProviderDbTypes
    SqlServer = 1
    MSAccess = 2
    Ibm = 3
End Enum

''' <summary>
''' Naming convention of the IBM i provider (the connection string's naming= value).
''' </summary>
Public Enum IbmConnNamingTypes
    Sql = 1
End Enum

''' <summary>
''' One database connection (SqlClient, OleDb, or the IBM i provider that IBM i Access installs), made
''' through DbProviderFactories by the provider's invariant name and opened on first use. Dispose
''' closes it.
''' </summary>
Public Class MyConnection
    Implements IDisposable

    Public ProviderMode As MyProviderModes
    Public ProviderDbType As MyProviderDbTypes
    Public Filepath As String
    Private m_Conn As DbConnection

    ''' <summary>
    ''' pv_Filepath is the database file (Access), or empty. pv_OpenNow opens the connection here
    ''' instead of on first use.
    ''' </summary>
    Public Sub New(pv_ProviderMode As MyProviderModes, pv_ProviderDbType As MyProviderDbTypes, pv_ConnString As String, pv_Filepath As String, pv_OpenNow As Boolean)
        Dim strInvariantName As String
        Try
            ProviderMode = pv_ProviderMode
            ProviderDbType = pv_ProviderDbType
            Filepath = pv_Filepath
            Select Case pv_ProviderMode
                Case MyProviderModes.Sql
                    strInvariantName = "System.Data.SqlClient"
                Case MyProviderModes.Oledb
                    strInvariantName = "System.Data.OleDb"
                Case MyProviderModes.Ibm
                    strInvariantName = "IBM.Data.DB2.iSeries"
                Case Else
                    Throw New ArgumentException("pv_ProviderMode is invalid.")
            End Select
            m_Conn = DbProviderFactories.GetFactory(strInvariantName).CreateConnection()
            m_Conn.ConnectionString = pv_ConnString
            If pv_OpenNow Then m_Conn.Open()
        Catch ex As Exception
            ex.Data.Add("pv_ProviderMode", pv_ProviderMode)
            ex.Data.Add("pv_ProviderDbType", pv_ProviderDbType)
            ex.Data.Add("pv_Filepath", pv_Filepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    ''' <summary>
    ''' Jet OLE DB connection string of an Access .mdb with its database password. Multi-user mode
    ''' shares the file (Share Deny None); otherwise it is opened exclusively.
    ''' </summary>
    Public Shared Function GetConnStrOledbMSAccessMdb(pv_Filepath As String, pv_Password As String, pv_MultiUserMode As Boolean) As String
        Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1};Mode={2}", pv_Filepath, pv_Password, If(pv_MultiUserMode, "Share Deny None", "Share Exclusive"))
    End Function

    ''' <summary>
    ''' The open connection: a SqlConnection in Sql mode, an OleDbConnection in Oledb mode.
    ''' </summary>
    Public Function IDbConnection() As System.Data.IDbConnection
        Try
            If m_Conn.State <> ConnectionState.Open Then m_Conn.Open()
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return m_Conn
    End Function

    Private Function NewCommand(pv_Sql As String) As DbCommand
        Dim cmd As DbCommand = CType(IDbConnection(), DbConnection).CreateCommand()
        cmd.CommandType = CommandType.Text
        cmd.CommandText = pv_Sql
        Return cmd
    End Function

    ''' <summary>
    ''' The first column of the first row as text; a null or no row gives "".
    ''' </summary>
    Public Function ExecuteScalar(pv_Sql As String) As String
        Try
            Using cmd As DbCommand = NewCommand(pv_Sql)
                Dim objValue As Object = cmd.ExecuteScalar()
                If objValue Is Nothing OrElse IsDBNull(objValue) Then Return ""
                Return objValue.ToString
            End Using
        Catch ex As Exception
            ex.Data.Add("pv_Sql", pv_Sql)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    Public Function ExecuteNonQuery2(pv_Sql As String) As Integer
        Try
            Using cmd As DbCommand = NewCommand(pv_Sql)
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ex.Data.Add("pv_Sql", pv_Sql)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    ''' <summary>
    ''' Fills a table named pv_TableName from pv_Sql. pv_Parameters (name to value, or Nothing) go in
    ''' as command parameters. pv_CloseConnection closes the connection afterwards.
    ''' </summary>
    Public Function GetTable(pv_TableName As String, pv_Sql As String, pv_CloseConnection As Boolean, pv_Parameters As Dictionary(Of String, Object)) As DataTable
        Dim dtReturnValue As New DataTable(pv_TableName)
        Try
            Using cmd As DbCommand = NewCommand(pv_Sql)
                If pv_Parameters IsNot Nothing Then
                    For Each kvp As KeyValuePair(Of String, Object) In pv_Parameters
                        Dim prm As DbParameter = cmd.CreateParameter()
                        prm.ParameterName = kvp.Key
                        prm.Value = If(kvp.Value, DBNull.Value)
                        cmd.Parameters.Add(prm)
                    Next
                End If
                Using rdr As DbDataReader = cmd.ExecuteReader()
                    dtReturnValue.Load(rdr)
                End Using
            End Using
            If pv_CloseConnection Then m_Conn.Close()
        Catch ex As Exception
            ex.Data.Add("pv_TableName", pv_TableName)
            ex.Data.Add("pv_Sql", pv_Sql)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return dtReturnValue
    End Function

    ''' <summary>
    ''' OLE DB schema rows of the table pv_TableName (none when it does not exist).
    ''' </summary>
    Public Function GetOledbTableSchemaInfo(pv_TableName As String) As DataTable
        Try
            Return GetOledbSchema(OleDbSchemaGuid.Tables, pv_TableName)
        Catch ex As Exception
            ex.Data.Add("pv_TableName", pv_TableName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    ''' <summary>
    ''' OLE DB column schema rows (COLUMN_NAME, ...) of the table pv_TableName.
    ''' </summary>
    Public Function GetOledbTableColumnsSchemaInfo(pv_TableName As String) As DataTable
        Try
            Return GetOledbSchema(OleDbSchemaGuid.Columns, pv_TableName)
        Catch ex As Exception
            ex.Data.Add("pv_TableName", pv_TableName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Function

    ' OLE DB schema rows of one kind (tables, columns) restricted to the table pv_TableName.
    Private Function GetOledbSchema(pv_SchemaGuid As Guid, pv_TableName As String) As DataTable
        Return CType(IDbConnection(), OleDbConnection).GetOleDbSchemaTable(pv_SchemaGuid, New Object() {Nothing, Nothing, pv_TableName, Nothing})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If m_Conn IsNot Nothing Then m_Conn.Dispose()
            m_Conn = Nothing
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

End Class
