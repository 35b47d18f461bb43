' Stand-in for SQL Server, which this machine doesn't have: the host's databases live on MariaDB and
' are reached through the served MySqlConnector. The given SQL stays as it is; the few T-SQL idioms
' MariaDB lacks are turned into MariaDB's in Rewrite (sql_mode MSSQL already takes [names]).
' A data access chooses it by the setting MIVETIA_DATABASE=MariaDB (environment variable).
Imports System.Text.RegularExpressions
Imports MySqlConnector

''' <summary>
''' An open-able connection to MariaDB with the SQL Server connection data (server, database, user,
''' password); its commands rewrite T-SQL before they run.
''' </summary>
Public Class MariaDbConnection
    Implements IDbConnection

    Private ReadOnly _connection As MySqlConnection

    ''' <summary>
    ''' True when the setting MIVETIA_DATABASE says MariaDB.
    ''' </summary>
    Public Shared ReadOnly Property IsChosen As Boolean
        Get
            Return String.Equals(Environment.GetEnvironmentVariable("MIVETIA_DATABASE"), "MariaDB", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' serverName may carry a port as "host,port" like SQL Server's.
    ''' </summary>
    Public Sub New(serverName As String, databaseName As String, userName As String, password As String, connectTimeout As Integer)
        Dim builder As New MySqlConnectionStringBuilder With {.Database = databaseName, .UserID = userName, .Password = password,
            .ConnectionTimeout = CUInt(Math.Max(connectTimeout, 1)), .AllowUserVariables = True, .CharacterSet = "utf8mb4"}
        Dim parts = If(serverName, "localhost").Split(","c)
        builder.Server = parts(0)
        If parts.Length > 1 Then builder.Port = CUInt(parts(1))
        _connection = New MySqlConnection(builder.ConnectionString)
    End Sub

    ''' <summary>
    ''' T-SQL into MariaDB: "SELECT TOP n …" becomes "SELECT … LIMIT n"; "SET @p = SCOPE_IDENTITY()" is
    ''' answered by the command after the insert (see MariaDbCommand); string + and LIKE escapes.
    ''' </summary>
    Public Shared Function Rewrite(sql As String) As String
        Dim top = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?);?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If top.Success Then sql = $"SELECT {top.Groups(2).Value} LIMIT {top.Groups(1).Value}"
        ' + beside a string literal joins strings ('||' under sql_mode MSSQL); the LIKE escapes [_] [%] [-] [''] ["] become MariaDB's.
        sql = Regex.Replace(Regex.Replace(sql, "(?<=')\s*\+", " ||"), "\+\s*(?=')", "|| ")
        sql = Regex.Replace(sql, "\[(''|[-_%""])\]", Function(m) If(m.Groups(1).Value = "_" OrElse m.Groups(1).Value = "%", "\" & m.Groups(1).Value, m.Groups(1).Value))
        Return Regex.Replace(sql, ";\s*SET\s+@\w+\s*=\s*SCOPE_IDENTITY\(\)\s*;?", "", RegexOptions.IgnoreCase)
    End Function

    Public Sub Open() Implements IDbConnection.Open
        _connection.Open()
        Using command = _connection.CreateCommand()
            command.CommandText = "SET SESSION sql_mode = 'MSSQL'"
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
        Return New MariaDbCommand(_connection.CreateCommand())
    End Function

    Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
        Return _connection.BeginTransaction()
    End Function

    Public Function BeginTransaction(il As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
        Return _connection.BeginTransaction(il)
    End Function

    Public Sub ChangeDatabase(databaseName As String) Implements IDbConnection.ChangeDatabase
        _connection.ChangeDatabase(databaseName)
    End Sub

    Public Sub Close() Implements IDbConnection.Close
        _connection.Close()
    End Sub

    Public Property ConnectionString As String Implements IDbConnection.ConnectionString
        Get
            Return _connection.ConnectionString
        End Get
        Set(value As String)
            _connection.ConnectionString = value
        End Set
    End Property

    Public ReadOnly Property ConnectionTimeout As Integer Implements IDbConnection.ConnectionTimeout
        Get
            Return _connection.ConnectionTimeout
        End Get
    End Property

    Public ReadOnly Property Database As String Implements IDbConnection.Database
        Get
            Return _connection.Database
        End Get
    End Property

    Public ReadOnly Property State As ConnectionState Implements IDbConnection.State
        Get
            Return _connection.State
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _connection.Dispose()
    End Sub
End Class

''' <summary>
''' A MySqlCommand whose text is rewritten before it runs. Output parameters (the identity of an
''' insert) are kept back from MariaDB and receive the last inserted ID.
''' </summary>
Public Class MariaDbCommand
    Implements IDbCommand

    Private ReadOnly _command As MySqlCommand

    Friend Sub New(command As MySqlCommand)
        _command = command
    End Sub

    Private Function Prepare() As List(Of MySqlParameter)
        _command.CommandText = MariaDbConnection.Rewrite(_command.CommandText)
        Dim outputs = _command.Parameters.Cast(Of MySqlParameter)().Where(Function(p) p.Direction <> ParameterDirection.Input).ToList()
        For Each p In outputs
            _command.Parameters.Remove(p)
        Next
        Return outputs
    End Function

    Public Function ExecuteNonQuery() As Integer Implements IDbCommand.ExecuteNonQuery
        Dim outputs = Prepare()
        Dim count = _command.ExecuteNonQuery()
        For Each p In outputs
            p.Value = CInt(_command.LastInsertedId)
        Next
        Return count
    End Function

    Public Function ExecuteReader() As IDataReader Implements IDbCommand.ExecuteReader
        Prepare()
        Return _command.ExecuteReader()
    End Function

    Public Function ExecuteReader(behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
        Prepare()
        Return _command.ExecuteReader(behavior)
    End Function

    Public Function ExecuteScalar() As Object Implements IDbCommand.ExecuteScalar
        Prepare()
        Return _command.ExecuteScalar()
    End Function

    Public Function CreateParameter() As IDbDataParameter Implements IDbCommand.CreateParameter
        Return _command.CreateParameter()
    End Function

    Public Sub Cancel() Implements IDbCommand.Cancel
        _command.Cancel()
    End Sub

    Public Sub Prepare1() Implements IDbCommand.Prepare
        _command.Prepare()
    End Sub

    Public Property CommandText As String Implements IDbCommand.CommandText
        Get
            Return _command.CommandText
        End Get
        Set(value As String)
            _command.CommandText = value
        End Set
    End Property

    Public Property CommandTimeout As Integer Implements IDbCommand.CommandTimeout
        Get
            Return _command.CommandTimeout
        End Get
        Set(value As Integer)
            _command.CommandTimeout = value
        End Set
    End Property

    Public Property CommandType As CommandType Implements IDbCommand.CommandType
        Get
            Return _command.CommandType
        End Get
        Set(value As CommandType)
            _command.CommandType = value
        End Set
    End Property

    Public Property Connection As IDbConnection Implements IDbCommand.Connection
        Get
            Return _command.Connection
        End Get
        Set(value As IDbConnection)
            Throw New NotSupportedException()
        End Set
    End Property

    Public ReadOnly Property Parameters As IDataParameterCollection Implements IDbCommand.Parameters
        Get
            Return _command.Parameters
        End Get
    End Property

    Public Property Transaction As IDbTransaction Implements IDbCommand.Transaction
        Get
            Return _command.Transaction
        End Get
        Set(value As IDbTransaction)
            _command.Transaction = CType(value, MySqlTransaction)
        End Set
    End Property

    Public Property UpdatedRowSource As UpdateRowSource Implements IDbCommand.UpdatedRowSource
        Get
            Return _command.UpdatedRowSource
        End Get
        Set(value As UpdateRowSource)
            _command.UpdatedRowSource = value
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _command.Dispose()
    End Sub
End Class
