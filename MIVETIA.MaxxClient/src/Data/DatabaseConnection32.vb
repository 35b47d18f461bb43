' Wraps one open ADO.NET connection, chosen from the shared Settings32 values, as either a JET
' database through OLE DB or SQL Server through SqlClient; when
' SqlOnMariaDb.MariaDbConnection.IsChosen is true, that connection type takes SQL Server's place.
' The shared factories pick the backend and the database, and a private constructor builds the
' connection string. Each constructor path ends in Initialize, so callers receive an opened
' connection. GetData and its table-naming wrappers read a query into a DataTable. UpdateData
' writes that table's added, modified and deleted rows back with INSERT, UPDATE and DELETE
' statements keyed on an ID column and aimed at DataTable.TableName. Callers pass their own
' transaction to each call, and disposing closes and releases the connection.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MIVETIA.MaxxClient.Data

Namespace Data
''' <summary>
''' All constructors are private, so instances come only from the shared factories; the caller owns
''' the instance and must dispose it to close the connection.
''' </summary>
Public Class DatabaseConnection32
    Implements IDisposable

    ''' <summary>
    ''' The connection every command of this instance is created on; a constructor sets it once, and
    ''' Dispose releases and clears it.
    ''' </summary>
    Dim _objDBConnection As IDbConnection = Nothing
    Dim _objCurrentTransaction As IDbTransaction = Nothing
    ''' <summary>
    ''' Makes Dispose run its work once; later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Records which constructor path built the instance; the SqlOnMariaDb path is also recorded as
    ''' SQL.
    ''' </summary>
    Private Enum DatabaseSystems
        SQL
        JET
    End Enum

    Private _DatabaseSystem As DatabaseSystems

    ''' <summary>
    ''' Reads Settings32 at call time, so it follows whatever settings were last stored there: the
    ''' database SQLDatabaseName with a 15-second connect timeout when UseSQLServer is set,
    ''' otherwise the file in JETFileName.
    ''' </summary>
    Public Shared Function CreateDataAccess() As DatabaseConnection32
        If Settings32.UseSQLServer Then
            Return New DatabaseConnection32(Settings32.SQLServerName, Settings32.SQLDatabaseName, Settings32.SQLUserName, Settings32.SQLUserPassword)
        Else
            Return New DatabaseConnection32(Settings32.JETFileName)
        End If
    End Function

    ''' <summary>
    ''' Makes the same choice as CreateDataAccess, but for the separate user database:
    ''' SQLDatabaseNameBenutzer on the same server with the same credentials, or
    ''' JETFileNameBenutzer.
    ''' </summary>
    Public Shared Function CreateDataAccessBenutzer() As DatabaseConnection32
        If Settings32.UseSQLServer Then
            Return New DatabaseConnection32(Settings32.SQLServerName, Settings32.SQLDatabaseNameBenutzer, Settings32.SQLUserName, Settings32.SQLUserPassword)
        Else
            Return New DatabaseConnection32(Settings32.JETFileNameBenutzer)
        End If
    End Function

    ''' <summary>
    ''' Builds a Jet 4.0 OLE DB connection string with the file as data source plus a database
    ''' password, then opens it.
    ''' </summary>
    Private Sub New(ByVal JETFileName As String)
        Me.DatabaseSystem = DatabaseSystems.JET
        Dim objConnectionBuilder As OleDbConnectionStringBuilder = New OleDbConnectionStringBuilder()
        objConnectionBuilder.DataSource = JETFileName
        objConnectionBuilder.Add("Provider", "Microsoft.Jet.OLEDB.4.0")
        objConnectionBuilder.Add("Jet OLEDB:Database Password", "<JET_DATABASE_PASSWORD>")
        _objDBConnection = New System.Data.OleDb.OleDbConnection(objConnectionBuilder.ConnectionString)
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' Uses a 15-second connect timeout; only CheckDBConnection asks for a shorter one.
    ''' </summary>
    Private Sub New(ByVal SQLServerName As String, ByVal SQLDatabaseName As String, ByVal SQLUserName As String, ByVal SQLUserPassword As String)
        Me.New(SQLServerName, SQLDatabaseName, SQLUserName, SQLUserPassword, 15)
    End Sub

    Private Sub New(ByVal SQLServerName As String, ByVal SQLDatabaseName As String, ByVal SQLUserName As String, ByVal SQLUserPassword As String, ByVal ConnectTimeout As Integer)
        Me.DatabaseSystem = DatabaseSystems.SQL

        ' Where no SQL Server is to be had, the setting MIVETIA_DATABASE=MariaDB puts the same
        ' databases on MariaDB (stand-in in stubs/SqlOnMariaDb).
        If SqlOnMariaDb.MariaDbConnection.IsChosen Then
            _objDBConnection = New SqlOnMariaDb.MariaDbConnection(SQLServerName, SQLDatabaseName, SQLUserName, SQLUserPassword, ConnectTimeout)
            Me.Initialize()
            Return
        End If

        Dim objConnectionBuilder As SqlConnectionStringBuilder = New SqlConnectionStringBuilder()
        objConnectionBuilder.DataSource = SQLServerName
        objConnectionBuilder.InitialCatalog = SQLDatabaseName
        ' An empty or missing user name switches to Windows integrated authentication, and the
        ' password is then not used.
        If String.IsNullOrEmpty(SQLUserName) Then
            objConnectionBuilder.IntegratedSecurity = True
        Else
            objConnectionBuilder.UserID = SQLUserName
            objConnectionBuilder.Password = SQLUserPassword
        End If
        ' MultipleActiveResultSets lets a command run while another reader is still open on this
        ' single connection.
        objConnectionBuilder.MultipleActiveResultSets = True
        objConnectionBuilder.PersistSecurityInfo = True
        objConnectionBuilder.ConnectTimeout = ConnectTimeout
        _objDBConnection = New SqlConnection(objConnectionBuilder.ConnectionString)
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' The constructors already call this, so calling it again on the same instance tries to open a
    ''' connection that is already open.
    ''' </summary>
    Public Sub Initialize()
        Me.DBConnection.Open()
    End Sub

    Public ReadOnly Property DBConnection As IDbConnection
        Get
            Return _objDBConnection
        End Get
    End Property

    ''' <summary>
    ''' Probes SQL Server with a 1-second connect timeout and a trivial select query, then disposes
    ''' the connection at once. Any exception, whether from opening or from the query, yields False.
    ''' When UseSQLServer is off, no connection is tried and the result is True.
    ''' </summary>
    Friend Shared Function CheckDBConnection() As Boolean
        Try
            If Settings32.UseSQLServer Then
                Using objDataAccess As New DatabaseConnection32(Settings32.SQLServerName, Settings32.SQLDatabaseName, Settings32.SQLUserName, Settings32.SQLUserPassword, 1)
                    Dim objCmd = objDataAccess.DBConnection.CreateCommand
                    objCmd.CommandText = "select 1"
                    objCmd.ExecuteScalar()
                End Using
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetData(ByVal SelectCommandText As String) As System.Data.DataTable
        Return Me.GetData(SelectCommandText, Nothing)
    End Function

    ''' <summary>
    ''' Runs the query on this instance's connection and copies every result row into a new
    ''' DataTable. A given transaction must belong to this connection; Nothing runs the command
    ''' outside any transaction. The returned table has no TableName, which UpdateData needs, so the
    ''' named wrappers below set one.
    ''' </summary>
    Public Function GetData(ByVal SelectCommandText As String, ByVal CurrentTransaction As IDbTransaction) As System.Data.DataTable
        Dim objDatatable As New System.Data.DataTable

        Using objCmd As IDbCommand = Me.DBConnection.CreateCommand
            objCmd.Transaction = CurrentTransaction
            objCmd.CommandText = SelectCommandText
            objDatatable.Load(objCmd.ExecuteReader())
        End Using

        Return objDatatable
    End Function

    Public Sub UpdateData(ByVal Data As DataTable, ByVal CurrentTransaction As IDbTransaction)
        Me.UpdateData(Data, CurrentTransaction, True)
    End Sub

    ''' <summary>
    ''' Writes each changed row as its own command, in row order, with TableName as the target table
    ''' and the column named ID as the key; unchanged and detached rows are skipped. With
    ''' IDAutoIncrement the database assigns new keys, and without it the row's own ID value is
    ''' inserted. A row that affects no record raises an exception and stops the loop, while earlier
    ''' rows stay written, so all-or-nothing needs a caller transaction that is rolled back.
    ''' </summary>
    Public Sub UpdateData(ByVal Data As DataTable, ByVal CurrentTransaction As IDbTransaction, ByVal IDAutoIncrement As Boolean)
        Dim intRowsAffected As Integer

        For Each objDataRow As DataRow In Data.Rows

            If objDataRow.RowState = DataRowState.Added Or objDataRow.RowState = DataRowState.Modified Or objDataRow.RowState = DataRowState.Deleted Then

                Using objCommand As IDbCommand = Me.DBConnection.CreateCommand
                    objCommand.Transaction = CurrentTransaction

                    If (objDataRow.RowState = DataRowState.Deleted) Then

                        Dim objIDParam As IDbDataParameter = objCommand.CreateParameter()
                        objIDParam.ParameterName = "@ID"
                        ' The current values of a deleted row can no longer be read, so the key
                        ' comes from its Original version.
                        objIDParam.Value = objDataRow.Item("ID", DataRowVersion.Original)
                        objCommand.Parameters.Add(objIDParam)
                        objCommand.CommandText = String.Format("DELETE FROM [{0}] WHERE ([ID] = @ID)", Data.TableName)

                    Else

                        ' Parameters are numbered @1, @2 and onward in column order, counting only
                        ' the columns that take part.
                        Dim intParamNum As Integer = 0

                        Dim lstInsertFields As New List(Of String)
                        Dim lstInsertParameters As New List(Of String)
                        Dim lstUpdateParameters As New List(Of String)

                        For Each objDataColumn As DataColumn In Data.Columns
                            Dim blnIDColumn As Boolean = objDataColumn.ColumnName.Equals("ID", StringComparison.InvariantCultureIgnoreCase)

                            ' Non-ID columns always take part. The ID column takes part only in an
                            ' added row, and not even then when IDAutoIncrement is set and
                            ' UseSQLServer is off, because JET fills that key itself and it is
                            ' read back afterwards. So an update never writes ID, and an insert on
                            ' SQL Server with IDAutoIncrement gets ID as an output parameter.
                            If Not blnIDColumn OrElse (objDataRow.RowState = DataRowState.Added AndAlso Not (IDAutoIncrement = True And Settings32.UseSQLServer = False)) Then

                                intParamNum += 1
                                Dim objParam As IDbDataParameter = objCommand.CreateParameter()
                                objParam.ParameterName = "@" & intParamNum.ToString
                                objParam.SourceColumn = objDataColumn.ColumnName
                                objParam.DbType = GetDatentyp(objDataColumn.DataType)
                                ' On JET, non-null date values are rebuilt from year down to
                                ' second, which drops fractions of a second; for example,
                                ' 10:15:30.750 is sent as 10:15:30.
                                If objParam.DbType = DbType.DateTime And Settings32.UseSQLServer = False AndAlso Not objDataRow.IsNull(objDataColumn.ColumnName) Then
                                    Dim dtmTemp As Date = objDataRow.Item(objDataColumn.ColumnName)
                                    Dim dtmTemp2 As Date = New Date(dtmTemp.Year, dtmTemp.Month, dtmTemp.Day, dtmTemp.Hour, dtmTemp.Minute, dtmTemp.Second)
                                    objParam.Value = dtmTemp2
                                Else
                                    objParam.Value = objDataRow.Item(objDataColumn.ColumnName)
                                End If
                                ' String parameters take the column's MaxLength, which DataColumn
                                ' leaves at -1 when no limit was set.
                                If objParam.DbType = DbType.String Then objParam.Size = objDataColumn.MaxLength

                                If (objDataRow.RowState = DataRowState.Added) Then
                                    ' The auto-increment ID is kept out of the column list; its
                                    ' parameter only receives the new key.
                                    If blnIDColumn And IDAutoIncrement Then
                                        objParam.Direction = ParameterDirection.Output
                                    Else
                                        lstInsertFields.Add("[" & objDataColumn.ColumnName & "]")
                                        lstInsertParameters.Add(objParam.ParameterName)
                                    End If
                                Else
                                    ' Modified rows build the SET list, for example "[Name] = @1,
                                    ' [Preis] = @2".
                                    lstUpdateParameters.Add("[" & objDataColumn.ColumnName & "] = " & objParam.ParameterName)
                                End If

                                objCommand.Parameters.Add(objParam)

                            End If
                        Next


                        If objDataRow.RowState = DataRowState.Added Then
                            Dim strSelectIdentity As String = Nothing

                            ' SCOPE_IDENTITY returns the key generated by the INSERT in this same
                            ' batch.
                            If objDataRow.RowState = DataRowState.Added And IDAutoIncrement = True And Settings32.UseSQLServer Then
                                ' Assigns to the ID's output parameter, wherever ID stands in
                                ' the table.
                                strSelectIdentity = String.Format("; SET {0} = SCOPE_IDENTITY();", objCommand.Parameters.Cast(Of IDataParameter).First(Function(p) p.Direction = ParameterDirection.Output).ParameterName)
                            End If

                            ' Example with columns ID, Name and Preis, IDAutoIncrement set and
                            ' UseSQLServer on: "INSERT INTO [T] ([Name], [Preis]) VALUES (@2, @3);
                            ' SET @1 = SCOPE_IDENTITY();". On JET, ID gets no parameter and the
                            ' suffix is empty, which gives "INSERT INTO [T] ([Name], [Preis])
                            ' VALUES (@1, @2)".
                            objCommand.CommandText = String.Format("INSERT INTO [{0}] ({1}) VALUES ({2}){3}", Data.TableName, String.Join(", ", lstInsertFields), String.Join(", ", lstInsertParameters), strSelectIdentity)
                        Else
                            Dim objIDParam As IDbDataParameter = objCommand.CreateParameter()
                            objIDParam.ParameterName = "@ID"
                            ' The key comes from the row's current version, and the ID column
                            ' itself is never part of the SET list.
                            objIDParam.Value = objDataRow.Item("ID")
                            objCommand.Parameters.Add(objIDParam)
                            objCommand.CommandText = String.Format("UPDATE [{0}] SET {1} WHERE ([ID] = @ID)", Data.TableName, String.Join(", ", lstUpdateParameters))
                        End If


                    End If

                    intRowsAffected = 0
                    ' For SqlCommand inserts with IDAutoIncrement, a SqlDataAdapter runs the
                    ' command so that the output ID parameter is copied back into the row through
                    ' its SourceColumn. The adapter also accepts the row's changes, so that row is
                    ' Unchanged afterwards. Every other case runs the command directly and leaves
                    ' the row state as it was.
                    If objDataRow.RowState = DataRowState.Added And IDAutoIncrement = True And TypeOf objCommand Is SqlCommand Then
                        Dim daMysqlDataAdapter = New SqlDataAdapter
                        daMysqlDataAdapter.InsertCommand = CType(objCommand, SqlCommand)
                        intRowsAffected = daMysqlDataAdapter.Update(New DataRow() {objDataRow})
                    Else
                        intRowsAffected = objCommand.ExecuteNonQuery()
                    End If

                    ' Zero affected records, for example an UPDATE or DELETE whose ID no longer
                    ' exists, aborts the remaining rows with this exception.
                    If intRowsAffected = 0 Then
                        Throw New Exception("Fehler beim Speichern. Keine Datensätze betroffen!")
                    End If

                    ' On JET the new key is fetched with @@Identity on the same connection and
                    ' transaction, which gives the last key generated on that connection. It is
                    ' written into the row's ID through CInt, and the row stays Added.
                    If objDataRow.RowState = DataRowState.Added And IDAutoIncrement = True And Settings32.UseSQLServer = False Then
                        Using objCommand2 As System.Data.IDbCommand = Me.DBConnection.CreateCommand
                            objCommand2.CommandText = "Select @@Identity"
                            objCommand2.Transaction = CurrentTransaction
                            Dim objIDValue As Object = objCommand2.ExecuteScalar()
                            If objIDValue IsNot Nothing Then objDataRow.Item("ID") = CInt(objIDValue)
                        End Using
                    End If

                End Using
            End If

        Next
    End Sub

    Public Function GetDataTableMaxxSettings(ByVal CommandText As String) As System.Data.DataTable
        Return GetDataTableMaxxSettings(CommandText, Nothing)
    End Function

    ''' <summary>
    ''' Naming the table MAXX_Einstellungen lets a later UpdateData on it write back to that
    ''' database table; the two wrappers below do the same for their tables.
    ''' </summary>
    Public Function GetDataTableMaxxSettings(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As DataTable
        Dim tabMaxxSettings As DataTable = Me.GetData(CommandText, CurrentTransaction)
        tabMaxxSettings.TableName = "MAXX_Einstellungen"
        Return tabMaxxSettings
    End Function

    Public Function GetDataTableMaxxUserSettings(ByVal CommandText As String) As System.Data.DataTable
        Return GetDataTableMaxxUserSettings(CommandText, Nothing)
    End Function

    Public Function GetDataTableMaxxUserSettings(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As System.Data.DataTable
        Dim tabMaxxUserSettings As DataTable = Me.GetData(CommandText, CurrentTransaction)
        tabMaxxUserSettings.TableName = "MAXX_Benutzereinstellungen"
        Return tabMaxxUserSettings
    End Function

    Public Function GetDataTableMaxxLicense(ByVal CommandText As String) As System.Data.DataTable
        Return GetDataTableMaxxLicense(CommandText, Nothing)
    End Function


    Public Function GetDataTableMaxxLicense(ByVal CommandText As String, ByVal CurrentTransaction As IDbTransaction) As System.Data.DataTable
        Dim tabMaxxLicenseBase As DataTable = Me.GetData(CommandText, CurrentTransaction)
        tabMaxxLicenseBase.TableName = "LizenzMaxx"
        Return tabMaxxLicenseBase
    End Function


    ''' <summary>
    ''' With disposing True, the connection is closed if it is open, then disposed and cleared;
    ''' closing also rolls back any transaction still pending on it. In every case the instance is
    ''' then marked, so repeated calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _objDBConnection IsNot Nothing Then
                    If _objDBConnection.State = ConnectionState.Open Then _objDBConnection.Close()
                    _objDBConnection.Dispose()
                    _objDBConnection = Nothing
                End If
            End If
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Property DatabaseSystem As DatabaseSystems
        Get
            Return _DatabaseSystem
        End Get
        Set(ByVal value As DatabaseSystems)
            _DatabaseSystem = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a column's .NET type to a DbType by exact type match. Decimal is sent as Double, and
    ''' any type not listed, such as Byte, Single or Byte(), falls back to AnsiString.
    ''' </summary>
    Private Shared Function GetDatentyp(ByVal Type As Type) As System.Data.DbType
        Select Case Type
            Case GetType(System.DateTime)
                Return DbType.DateTime
            Case GetType(Boolean)
                Return DbType.Boolean
            Case GetType(String)
                Return DbType.String
            Case GetType(Int16)
                Return DbType.Int16
            Case GetType(Integer) 'int32, int
                Return DbType.Int32
            Case GetType(Int64)
                Return DbType.Int64
            Case GetType(System.Guid)
                Return DbType.Guid
            Case GetType(Decimal)
                Return DbType.Double
            Case GetType(Double)
                Return DbType.Double
            Case Else
                Return DbType.AnsiString
        End Select
    End Function

End Class
End Namespace
