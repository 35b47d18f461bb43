' Wraps one open database connection, either to a Jet file through OLE DB or to SQL Server (or to
' the MariaDB connection class when that is chosen), picked from the shared Settings32 values at
' creation time. Callers get instances only through the shared factories, and the constructors
' open the connection before returning. The caller owns the instance and must Dispose it to close
' the connection. GetData runs a query into a new DataTable, and UpdateData writes that table's
' pending row changes back, building one INSERT, UPDATE or DELETE statement per changed row
' against the table named by DataTable.TableName. Both methods take an optional transaction, which
' ADO.NET requires to belong to this instance's connection.
Imports System.Data.SqlClient

Namespace POS.Fakt32.Data

    Partial Public Class DatabaseConnection32
        Implements IDisposable

        ''' <summary>
        ''' Each constructor records its choice through DatabaseSystem. The branches in the shown
        ''' code test Settings32.UseSQLServer instead.
        ''' </summary>
        Private Enum DatabaseSystems
            SQL
            JET
        End Enum

        ''' <summary>
        ''' Created and opened by a constructor and closed only by Dispose, which also sets it to
        ''' Nothing. After that, DBConnection returns Nothing.
        ''' </summary>
        Private _objDBConnection As IDbConnection
        Private _objCurrentTransaction As IDbTransaction = Nothing
        Private _DatabaseSystem As DatabaseSystems

        ''' <summary>
        ''' Reads Settings32 at call time, so one of the Settings32 initialize methods must have run
        ''' first; otherwise the Jet branch is taken with a Nothing file name.
        ''' </summary>
        Public Shared Function CreateDataAccess() As DatabaseConnection32
            If Settings32.UseSQLServer Then
                Return New DatabaseConnection32(Settings32.SQLServerName, Settings32.SQLDatabaseName, Settings32.SQLUserName, Settings32.SQLUserPassword)
            Else
                Return New DatabaseConnection32(Settings32.JETFileName)
            End If
        End Function

        ''' <summary>
        ''' Makes the same choice as CreateDataAccess but opens the user database: on SQL Server,
        ''' the SQLDatabaseNameBenutzer catalog on the same server with the same login; on Jet, the
        ''' Benutzer file path that Settings32 derived.
        ''' </summary>
        Public Shared Function CreateDataAccessBenutzer() As DatabaseConnection32
            If Settings32.UseSQLServer Then
                Return New DatabaseConnection32(Settings32.SQLServerName, Settings32.SQLDatabaseNameBenutzer, Settings32.SQLUserName, Settings32.SQLUserPassword)
            Else
                Return New DatabaseConnection32(Settings32.JETFileNameBenutzer)
            End If
        End Function

        ''' <summary>
        ''' Uses the Jet 4.0 OLE DB provider with the file as data source and a fixed database
        ''' password. Because the connection opens before the constructor returns, a missing or
        ''' locked file throws here.
        ''' </summary>
        Private Sub New(ByVal JETFileName As String)
            DatabaseSystem = DatabaseSystems.JET
            Dim builder As New System.Data.OleDb.OleDbConnectionStringBuilder
            builder.DataSource = JETFileName
            builder.Add("Provider", "Microsoft.Jet.OLEDB.4.0")
            builder.Add("Jet OLEDB:Database Password", "<JET_DATABASE_PASSWORD>")
            _objDBConnection = New System.Data.OleDb.OleDbConnection(builder.ConnectionString)
            Initialize()
        End Sub

        Private Sub New(ByVal SQLServerName As String, ByVal SQLDatabaseName As String, ByVal SQLUserName As String, ByVal SQLUserPassword As String)
            ' Defaults to a 15-second connect timeout; CheckDBConnection uses the longer overload
            ' with 1 second.
            Me.New(SQLServerName, SQLDatabaseName, SQLUserName, SQLUserPassword, 15)
        End Sub
        Private Sub New(ByVal SQLServerName As String, ByVal SQLDatabaseName As String, ByVal SQLUserName As String, ByVal SQLUserPassword As String, ByVal ConnectTimeout As Integer)
            DatabaseSystem = DatabaseSystems.SQL
            Dim builder As New SqlClient.SqlConnectionStringBuilder
            builder.DataSource = SQLServerName
            builder.InitialCatalog = SQLDatabaseName
            ' An empty or Nothing user name switches to Windows integrated security and ignores
            ' the password; otherwise a SQL login is used.
            If String.IsNullOrEmpty(SQLUserName) Then
                builder.IntegratedSecurity = True
            Else
                builder.UserID = SQLUserName
                builder.Password = SQLUserPassword
            End If
            ' MARS lets several readers stay open on one connection, and PersistSecurityInfo keeps
            ' the password readable in ConnectionString after Open. These builder settings reach
            ' only SqlConnection, because MariaDbConnection receives the raw arguments instead.
            builder.MultipleActiveResultSets = True
            builder.PersistSecurityInfo = True
            builder.ConnectTimeout = ConnectTimeout
            ' The setting MIVETIA_DATABASE=MariaDB puts the same server data on the MariaDB stand-in.
            If SqlOnMariaDb.MariaDbConnection.IsChosen Then
                _objDBConnection = New SqlOnMariaDb.MariaDbConnection(SQLServerName, SQLDatabaseName, SQLUserName, SQLUserPassword, ConnectTimeout)
            Else
                _objDBConnection = New System.Data.SqlClient.SqlConnection(builder.ConnectionString)
            End If
            Initialize()
        End Sub
        ''' <summary>
        ''' Every constructor ends here, so an instance is handed out with its connection already
        ''' open, and an open failure surfaces as an exception from the factory.
        ''' </summary>
        Public Sub Initialize()
            DBConnection.Open()
        End Sub

        Public ReadOnly Property DBConnection As IDbConnection
            Get
                Return _objDBConnection
            End Get
        End Property

        ''' <summary>
        ''' Probes SQL Server only: it opens a separate connection with a 1-second timeout, runs
        ''' "select 1" and disposes it. Any exception gives False. In Jet mode it returns True
        ''' without touching the file.
        ''' </summary>
        Friend Shared Function CheckDBConnection() As Boolean
            Try
                If Settings32.UseSQLServer Then
                    Using DBA As New DatabaseConnection32(Settings32.SQLServerName, Settings32.SQLDatabaseName, Settings32.SQLUserName, Settings32.SQLUserPassword, 1)
                        Dim cmd As IDbCommand = DBA.DBConnection.CreateCommand
                        cmd.CommandText = "select 1"
                        cmd.ExecuteScalar()
                    End Using
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function GetData(ByVal SelectCommandText As String) As DataTable
            Return GetData(SelectCommandText, Nothing)
        End Function
        ''' <summary>
        ''' The transaction is assigned even when it is Nothing. SqlClient rejects a command without
        ''' a transaction while its connection has one pending, so callers inside a transaction must
        ''' pass it. TableName stays empty here; the wrappers in the other partial file set it.
        ''' </summary>
        Public Function GetData(ByVal SelectCommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
            Dim tbl As New DataTable
            Using cmd As IDbCommand = DBConnection.CreateCommand
                cmd.Transaction = CurrentTransaction
                cmd.CommandText = SelectCommandText
                tbl.Load(cmd.ExecuteReader)
            End Using
            Return tbl
        End Function

        ''' <summary>
        ''' Assumes ID is an auto-increment key.
        ''' </summary>
        Public Sub UpdateData(ByVal Data As DataTable, ByVal CurrentTransaction As IDbTransaction)
            UpdateData(Data, CurrentTransaction, True)
        End Sub
        ''' <summary>
        ''' Works row by row: each changed row gets its own command, executed at once. An exception
        ''' stops the loop, and rows already written stay written unless the caller's transaction is
        ''' rolled back. The table must have an ID column, and TableName must name the target table.
        ''' </summary>
        Public Sub UpdateData(ByVal Data As DataTable, ByVal CurrentTransaction As IDbTransaction, ByVal IDAutoIncrement As Boolean)
            For Each row As DataRow In Data.Rows
                ' Unchanged and Detached rows are skipped.
                If (row.RowState = DataRowState.Added) Or (row.RowState = DataRowState.Modified) Or (row.RowState = DataRowState.Deleted) Then
                    Using cmd As IDbCommand = DBConnection.CreateCommand
                        cmd.Transaction = CurrentTransaction
                        If row.RowState = DataRowState.Deleted Then

                            ' A deleted row's Current values can't be read, so the Original ID is
                            ' used. It is formatted straight into the text, for example ID 7 in
                            ' Adressen gives "DELETE FROM [Adressen] WHERE ([ID] = 7)".
                            cmd.CommandText = String.Format("DELETE FROM [{0}] WHERE ([ID] = {1})", Data.TableName, row("ID", DataRowVersion.Original))

                        Else
                            Dim ParamIndex As Integer = 0
                            Dim I_Felder As New List(Of String)
                            Dim I_Werte As New List(Of String)
                            Dim U_Werte As New List(Of String)
                            For Each col As DataColumn In Data.Columns
                                Dim ColumnIsID As Boolean = col.ColumnName.Equals("ID", StringComparison.InvariantCultureIgnoreCase)
                                ' AndAlso binds tighter than OrElse, so every non-ID column is
                                ' taken. The ID column is taken only for Added rows, and then not
                                ' for auto-increment on Jet. Result: SQL Server with
                                ' auto-increment gets an output parameter, no auto-increment
                                ' inserts the given ID, and Jet with auto-increment leaves ID out
                                ' and reads it back with @@Identity.
                                If Not ColumnIsID OrElse row.RowState = DataRowState.Added AndAlso Not (IDAutoIncrement And Not Settings32.UseSQLServer) Then
                                    ParamIndex += 1
                                    Dim param As IDbDataParameter = cmd.CreateParameter
                                    ' Parameters are numbered @1, @2 and so on in column order and
                                    ' added in the same order as they appear in the SQL text. This
                                    ' matters for OLE DB, which binds parameters by position
                                    ' rather than by name.
                                    param.ParameterName = "@" & ParamIndex.ToString
                                    param.SourceColumn = col.ColumnName
                                    param.DbType = GetDatentyp(col.DataType)
                                    ' For Jet the value is rebuilt to whole seconds, for example
                                    ' 10:15:30.750 becomes 10:15:30. A DBNull date is passed on
                                    ' as it is.
                                    If param.DbType = DbType.DateTime And Not Settings32.UseSQLServer AndAlso Not row.IsNull(col.ColumnName) Then
                                        Dim Dat As Date = CDate(row(col.ColumnName))
                                        param.Value = New Date(Dat.Year, Dat.Month, Dat.Day, Dat.Hour, Dat.Minute, Dat.Second)
                                    Else
                                        param.Value = row(col.ColumnName)
                                    End If
                                    ' DataColumn.MaxLength is -1 when the column sets no limit.
                                    If param.DbType = DbType.String Then param.Size = col.MaxLength

                                    If row.RowState = DataRowState.Added Then
                                        ' The output parameter stays out of the INSERT field list;
                                        ' it only receives the new identity afterwards.
                                        If ColumnIsID And IDAutoIncrement Then
                                            param.Direction = ParameterDirection.Output
                                        Else
                                            I_Felder.Add(String.Format("[{0}]", col.ColumnName))
                                            I_Werte.Add(param.ParameterName)
                                        End If
                                    Else
                                        U_Werte.Add(String.Format("[{0}] = {1}", col.ColumnName, param.ParameterName))
                                    End If
                                    cmd.Parameters.Add(param)
                                End If
                            Next
                            If row.RowState = DataRowState.Added Then
                                Dim ScopeIdentity As String = Nothing
                                If (row.RowState = DataRowState.Added And IDAutoIncrement And Settings32.UseSQLServer) Then
                                    ' The ID's output parameter receives the identity, wherever
                                    ' ID stands in Data.Columns. SCOPE_IDENTITY ignores identities
                                    ' created by triggers.
                                    ScopeIdentity = String.Format("; SET {0} = SCOPE_IDENTITY();", cmd.Parameters.Cast(Of IDataParameter).First(Function(p) p.Direction = ParameterDirection.Output).ParameterName)
                                End If
                                ' Example with columns ID and Name on SQL Server with
                                ' auto-increment: ID becomes output @1 and Name becomes @2, giving
                                ' "INSERT INTO [Adressen] ([Name]) VALUES (@2); SET @1 =
                                ' SCOPE_IDENTITY();". On Jet, ID is skipped and the text is
                                ' "INSERT INTO [Adressen] ([Name]) VALUES (@1)".
                                cmd.CommandText = String.Format("INSERT INTO [{0}] ({1}) VALUES ({2}){3}", Data.TableName, String.Join(", ", I_Felder), String.Join(", ", I_Werte), ScopeIdentity)
                            Else
                                ' Uses the row's current ID, formatted into the text, for example
                                ' "UPDATE [Adressen] SET [Name] = @1 WHERE ([ID] = 7)"; the ID is
                                ' never part of SET.
                                cmd.CommandText = String.Format("UPDATE [{0}] SET {1} WHERE ([ID] = {2})", Data.TableName, String.Join(", ", U_Werte), row("ID"))
                            End If
                        End If

                        Dim Result As Integer = 0
                        ' For a SqlCommand, the adapter's Update uses the command's default
                        ' UpdatedRowSource to copy the output parameter back into the row through
                        ' its SourceColumn, ID. It then accepts the row, which leaves it
                        ' Unchanged.
                        If (row.RowState = DataRowState.Added And IDAutoIncrement And Settings32.UseSQLServer) Then
                            If TypeOf cmd Is SqlCommand Then
                                Dim da As New SqlDataAdapter
                                da.InsertCommand = cmd
                                Result = da.Update(New DataRow() {row})
                            Else
                                ' The stand-in fills the output parameter with the new ID.
                                Dim IDParam = cmd.Parameters.Cast(Of IDataParameter).First(Function(p) p.Direction = ParameterDirection.Output)
                                Result = cmd.ExecuteNonQuery
                                ' Reaches the same end state as the adapter path: the new ID is in
                                ' the row and the row is Unchanged.
                                row("ID") = IDParam.Value
                                row.AcceptChanges()
                            End If
                        Else
                            Result = cmd.ExecuteNonQuery
                        End If

                        ' Zero affected rows, such as an UPDATE or DELETE whose ID no longer
                        ' exists, raises an exception that ends the loop.
                        If Result = 0 Then Throw New Exception("Fehler beim Speichern. Keine Datensätze betroffen!")
                        ' On Jet the row is still Added here, because ExecuteNonQuery accepts
                        ' nothing. @@Identity on the same connection and transaction returns the
                        ' ID just generated. The row is not accepted afterwards, so it stays
                        ' Added, unlike on the SQL Server paths.
                        If (row.RowState = DataRowState.Added And IDAutoIncrement And Not Settings32.UseSQLServer) Then
                            Using CmdIdentity As IDbCommand = DBConnection.CreateCommand
                                CmdIdentity.CommandText = "Select @@Identity"
                                CmdIdentity.Transaction = CurrentTransaction
                                Dim NewID As Object = CmdIdentity.ExecuteScalar
                                If Not NewID Is Nothing Then row.Item("ID") = CInt(NewID)
                            End Using
                        End If
                    End Using ' IDbCommand
                End If
            Next
        End Sub

        Private Property DatabaseSystem As DatabaseSystems
            Get
                Return _DatabaseSystem
            End Get
            Set(value As DatabaseSystems)
                _DatabaseSystem = value
            End Set
        End Property


        ''' <summary>
        ''' Select Case compares Type objects for equality, so only these exact types match. Decimal
        ''' and Double both map to Double, and any other type, such as Byte, Single or Byte(), maps
        ''' to AnsiString.
        ''' </summary>
        Private Shared Function GetDatentyp(ByVal Type As System.Type) As System.Data.DbType
            Select Case Type

                Case GetType(DateTime)
                    Return System.Data.DbType.DateTime
                Case GetType(Boolean)
                    Return System.Data.DbType.Boolean
                Case GetType(String)
                    Return System.Data.DbType.String
                Case GetType(Int16)
                    Return System.Data.DbType.Int16
                Case GetType(Int32)
                    Return System.Data.DbType.Int32
                Case GetType(Int64)
                    Return System.Data.DbType.Int64
                Case GetType(Guid)
                    Return System.Data.DbType.Guid
                Case GetType(Decimal)
                    Return System.Data.DbType.Double
                Case GetType(Double)
                    Return System.Data.DbType.Double
                Case Else
                    Return System.Data.DbType.AnsiString
            End Select
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        ''' Closes the connection if it is open, disposes it and clears the field. Later calls do
        ''' nothing because disposedValue is set. With disposing False, the method only marks the
        ''' instance as disposed.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _objDBConnection IsNot Nothing Then
                        If _objDBConnection.State = ConnectionState.Open Then _objDBConnection.Close()
                        _objDBConnection.Dispose()
                        _objDBConnection = Nothing
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
