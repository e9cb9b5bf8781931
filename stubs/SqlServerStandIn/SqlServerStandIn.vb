' Stand-in for the SQL Server ADO.NET provider, which is not to be had here. It hands each command
' to PostgreSQL through Npgsql after rewriting the T-SQL that PostgreSQL cannot parse: "top N"
' becomes a limit at the end of its (sub-)query and "db..table" becomes "db.table". getdate(),
' SYS.DATABASES and SYSOBJECTS are created in PostgreSQL by standin.sql beside this file.
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' SqlCommand sends T-SQL to SQL Server unchanged, but this stub rewrites it: "db..t" becomes
''' "db.t", and each "select top N" loses "top N" and gains " limit N" where its query ends, so
''' "select top 1 a from s..t where b in (select c from u)" becomes "select a from s.t where b in
''' (select c from u) limit 1".
''' </summary>
Public NotInheritable Class SqlServerStandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlServerStandInFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New NpgsqlConnection()
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New TSqlCommand()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New NpgsqlParameter()
    End Function

    Public Overrides Function CreateConnectionStringBuilder() As DbConnectionStringBuilder
        Return New NpgsqlConnectionStringBuilder()
    End Function
End Class

''' <summary>
''' A command whose text is rewritten from T-SQL before Npgsql runs it.
''' </summary>
Public NotInheritable Class TSqlCommand
    Inherits DbCommand

    Private Shared ReadOnly TopPattern As New Regex("\b(select\s+)top\s+(\d+)\s+", RegexOptions.IgnoreCase)
    Private Shared ReadOnly DatabaseTablePattern As New Regex("\b(\w+)\.\.(\w+)")
    Private ReadOnly _inner As New NpgsqlCommand()
    Private _text As String = ""

    Public Shared Function Rewrite(ByVal sql As String) As String
        sql = DatabaseTablePattern.Replace(sql, "$1.$2")
        Dim m As Match = TopPattern.Match(sql)
        While m.Success
            ' The query ends at the bracket that closes its sub-query, or at the end of the text.
            Dim start As Integer = m.Index + m.Length
            Dim i As Integer = start
            Dim depth As Integer = 0
            Dim quoted As Boolean = False
            While i < sql.Length
                Dim c As Char = sql(i)
                If c = "'"c Then quoted = Not quoted
                If Not quoted AndAlso c = "("c Then depth += 1
                If Not quoted AndAlso c = ")"c Then
                    If depth = 0 Then Exit While
                    depth -= 1
                End If
                i += 1
            End While
            sql = sql.Substring(0, m.Index) & m.Groups(1).Value & sql.Substring(start, i - start) & " limit " & m.Groups(2).Value & sql.Substring(i)
            m = TopPattern.Match(sql)
        End While
        Return sql
    End Function

    Public Overrides Property CommandText As String
        Get
            Return _text
        End Get
        Set(value As String)
            _text = value
            _inner.CommandText = Rewrite(value)
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return _inner.CommandTimeout
        End Get
        Set(value As Integer)
            _inner.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return _inner.CommandType
        End Get
        Set(value As CommandType)
            _inner.CommandType = value
        End Set
    End Property

    ''' <summary>
    ''' These two are plain properties that start as False and None here, where SqlCommand starts
    ''' with True and Both.
    ''' </summary>
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _inner.Connection
        End Get
        Set(value As DbConnection)
            _inner.Connection = DirectCast(value, NpgsqlConnection)
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _inner.Transaction
        End Get
        Set(value As DbTransaction)
            _inner.Transaction = DirectCast(value, NpgsqlTransaction)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _inner.Parameters
        End Get
    End Property

    Public Overrides Sub Cancel()
        _inner.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        _inner.Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return _inner.CreateParameter()
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return _inner.ExecuteReader(behavior)
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return _inner.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return _inner.ExecuteScalar()
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
