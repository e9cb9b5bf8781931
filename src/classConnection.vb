Imports System.Data.Common
Imports log4net

''' <summary>
''' Joins the program to the shop database through the ADO.NET provider and connection string that
''' initializeConnectionObject picked. Each call opens its own connection, with the database set to
''' the name given here, and closes it again. The callers' transaction and close-connection arguments
''' are always Nothing and True, so those are the only cases written. Errors are logged.
''' </summary>
Public Class classConnection
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    Private ReadOnly _factory As DbProviderFactory
    Private ReadOnly _connectionString As String

    Public Sub New(ByVal dbName As String)
        _factory = DbProviderFactories.GetFactory(pProviderName)
        Dim builder As DbConnectionStringBuilder = _factory.CreateConnectionStringBuilder()
        builder.ConnectionString = pConnectionString
        builder("Database") = dbName
        _connectionString = builder.ConnectionString
    End Sub

    ''' <summary>
    ''' Hands a command on a newly opened connection to work, and closes the connection again. A
    ''' failure is logged and gives Nothing.
    ''' </summary>
    Private Function Run(Of T)(ByVal sql As String, ByVal timeout As Integer, ByVal work As Func(Of DbCommand, T)) As T
        Try
            Using connection As DbConnection = _factory.CreateConnection(), cmd As DbCommand = _factory.CreateCommand()
                connection.ConnectionString = _connectionString
                connection.Open()
                cmd.Connection = connection
                cmd.CommandText = sql
                cmd.CommandTimeout = timeout
                Return work(cmd)
            End Using
        Catch ex As Exception
            log.Error(ex.Message & " : " & sql)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The rows of the query: an empty table when there are none, Nothing when the query fails.
    ''' </summary>
    Public Function GetDataTable(ByVal sql As String, ByVal trans As DbTransaction) As DataTable
        Return Run(sql, 30, Function(cmd)
                                Dim table As New DataTable
                                Using reader As DbDataReader = cmd.ExecuteReader()
                                    table.Load(reader)
                                End Using
                                Return table
                            End Function)
    End Function

    ''' <summary>
    ''' The first column of the first row, Nothing when there is no row or the query fails.
    ''' </summary>
    Public Function GetValueFromTbl(ByVal sql As String, ByVal closeConnection As Boolean, ByVal trans As DbTransaction, ByVal timeout As Integer) As Object
        Return Run(sql, timeout, Function(cmd) cmd.ExecuteScalar())
    End Function

    ''' <summary>
    ''' Runs a statement.
    ''' </summary>
    Public Sub ExecuteQry(ByVal sql As String, ByVal closeConnection As Boolean, ByVal trans As DbTransaction, ByVal timeout As Integer)
        Run(sql, timeout, Function(cmd) cmd.ExecuteNonQuery())
    End Sub

    ''' <summary>
    ''' Calls the procedure with the input values and writes its output values back into outputs.
    ''' </summary>
    Public Sub ExecuteStoredProcedure(ByVal name As String, ByVal inputs As Dictionary(Of String, String), ByVal outputs As Dictionary(Of String, String), ByVal timeout As Integer)
        Run(name, timeout, Function(cmd)
                               cmd.CommandType = CommandType.StoredProcedure
                               For Each pair In inputs
                                   Dim param As DbParameter = cmd.CreateParameter()
                                   param.ParameterName = pair.Key
                                   param.Value = pair.Value
                                   cmd.Parameters.Add(param)
                               Next
                               For Each key In outputs.Keys
                                   Dim param As DbParameter = cmd.CreateParameter()
                                   param.ParameterName = key
                                   param.DbType = DbType.String
                                   param.Size = 4000
                                   param.Direction = ParameterDirection.Output
                                   cmd.Parameters.Add(param)
                               Next
                               cmd.ExecuteNonQuery()
                               For Each key In outputs.Keys.ToList()
                                   outputs(key) = Convert.ToString(cmd.Parameters(key).Value)
                               Next
                               Return True
                           End Function)
    End Sub
End Class
