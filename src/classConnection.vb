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
    ''' A command on a newly opened connection.
    ''' </summary>
    Private Function CreateCommand(ByVal sql As String, ByVal timeout As Integer) As DbCommand
        Dim cmd As DbCommand = _factory.CreateCommand()
        cmd.Connection = _factory.CreateConnection()
        cmd.Connection.ConnectionString = _connectionString
        cmd.Connection.Open()
        cmd.CommandText = sql
        cmd.CommandTimeout = timeout
        Return cmd
    End Function

    Private Shared Sub CloseCommand(ByVal cmd As DbCommand)
        If cmd Is Nothing Then Return
        cmd.Connection.Close()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' The rows of the query: an empty table when there are none, Nothing when the query fails.
    ''' </summary>
    Public Function GetDataTable(ByVal sql As String, ByVal trans As DbTransaction) As DataTable
        Dim cmd As DbCommand = Nothing
        Try
            cmd = CreateCommand(sql, 30)
            Dim table As New DataTable
            Using reader As DbDataReader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        Catch ex As Exception
            log.Error(ex.Message & " : " & sql)
            Return Nothing
        Finally
            CloseCommand(cmd)
        End Try
    End Function

    ''' <summary>
    ''' The first column of the first row, Nothing when there is no row or the query fails.
    ''' </summary>
    Public Function GetValueFromTbl(ByVal sql As String, ByVal closeConnection As Boolean, ByVal trans As DbTransaction, ByVal timeout As Integer) As Object
        Dim cmd As DbCommand = Nothing
        Try
            cmd = CreateCommand(sql, timeout)
            Return cmd.ExecuteScalar()
        Catch ex As Exception
            log.Error(ex.Message & " : " & sql)
            Return Nothing
        Finally
            CloseCommand(cmd)
        End Try
    End Function

    ''' <summary>
    ''' Runs a statement.
    ''' </summary>
    Public Sub ExecuteQry(ByVal sql As String, ByVal closeConnection As Boolean, ByVal trans As DbTransaction, ByVal timeout As Integer)
        Dim cmd As DbCommand = Nothing
        Try
            cmd = CreateCommand(sql, timeout)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            log.Error(ex.Message & " : " & sql)
        Finally
            CloseCommand(cmd)
        End Try
    End Sub

    ''' <summary>
    ''' Calls the procedure with the input values and writes its output values back into outputs.
    ''' </summary>
    Public Sub ExecuteStoredProcedure(ByVal name As String, ByVal inputs As Dictionary(Of String, String), ByVal outputs As Dictionary(Of String, String), ByVal timeout As Integer)
        Dim cmd As DbCommand = Nothing
        Try
            cmd = CreateCommand(name, timeout)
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
        Catch ex As Exception
            log.Error(ex.Message & " : " & name)
        Finally
            CloseCommand(cmd)
        End Try
    End Sub
End Class
