' Reads and writes the per-user and global Maxx settings plus the license, each as the first row
' of a table that a query selects. Per-user values live in MAXX_Benutzereinstellungen and are
' found by the current Settings32.BenutzerID and a key; Werte holds the payload, either JSON from
' the DTO types or a raw string. Every store follows one pattern: open a connection and a
' transaction, reread the row, reuse it or create a new one, set the fields, push it with
' UpdateData, then commit. New rows on Jet first get non-null defaults from DatensatzLeerstellen
' and an ID from SetAutoID, so Settings32 must be initialised before any call.
Imports MIVETIA.MaxxClient.Management

Namespace Data
	Public NotInheritable Class DataAccess32
		''' <summary>
		''' Prefix of the per-button key, followed by the tag number: tag 3 looks up the key
		''' "ShowMaxxAsWindow3".
		''' </summary>
		Private Const SchluesselShowMaxxAsWindow As String = "ShowMaxxAsWindow"

		''' <summary>
		''' The host program whose data this access reads; its documents are cached under its key.
		''' </summary>
		Public Const ProgrammKey As DataContracts.ProgramKey = DataContracts.ProgramKey.Fakt

		''' <summary>
		''' Shared by the three user-setting stores, so a window, MaxxBoxx or general user store
		''' waits for any other one running in this process.
		''' </summary>
		Private Shared _syncLockObject As New Object()

		''' <summary>
		''' The class has only shared members, so it cannot be instantiated.
		''' </summary>
		Private Sub New()
		End Sub

		''' <summary>
		''' Lädt die Einstellungen des angemeldeten Benutzers die eine bestimmte Schaltfläche betreffen ob Maxx als eigenständiges Fenster angezeigt werden soll
		''' </summary>
		Public Shared Function GetMaxxUserSettingShowMaxxAsWindow(tag As Integer) As Boolean

			' Each call opens its own connection, and the Using block disposes it even on the
			' early Return.
			Using db = DatabaseConnection32.CreateDataAccess()
				' The tag goes into the key as an integer, so no quote doubling is needed here,
				' unlike the string keys below.
				Dim dtMaxxBenutzereinstellungen = db.GetDataTableMaxxUserSettings($"SELECT TOP 1 * From MAXX_Benutzereinstellungen WHERE BenutzerID = {Settings32.BenutzerID} AND Schluessel LIKE '{SchluesselShowMaxxAsWindow}{tag}'")

				If dtMaxxBenutzereinstellungen.Rows.Count > 0 Then
					Return CBool(dtMaxxBenutzereinstellungen.Rows(0)("Werte"))
				End If
			End Using

			' False also covers the case where the user never stored this button's setting.
			Return False

		End Function

		''' <summary>
		''' Lädt die Maxx Fenstereinstellungen die gelten, wenn Maxx als eigenständiges Fenster angezeigt wird.
		''' </summary>
		Public Shared Function GetMaxxWindowSettings(key As String) As WindowSettings32_DTO

			Using db = DatabaseConnection32.CreateDataAccess()
				' Single quotes in the key are doubled so it stays one SQL string literal: a'b
				' becomes 'a''b'.
				Dim dtMaxxBenutzereinstellungen = db.GetDataTableMaxxUserSettings($"SELECT TOP 1 * From MAXX_Benutzereinstellungen WHERE BenutzerID = {Settings32.BenutzerID} AND Schluessel LIKE '{Replace(key, "'", "''")}'")
				If dtMaxxBenutzereinstellungen.Rows.Count > 0 Then
					Dim row = dtMaxxBenutzereinstellungen.Rows(0)
					' The ID comes from the row, not from the JSON.
					Dim settings = WindowSettings32_DTO.FromJson(CStr(row("Werte")))
					' This keeps the caller's DTO tied to the stored record.
					settings.ID = CInt(row("ID"))
					Return settings
				End If
			End Using

			' Without a stored row, a fixed default size is returned and ID keeps the default
			' value of its type.
			Dim windowSettings As New WindowSettings32_DTO With {
			.Height = 10440,
			.Width = 15165
		}

			Return windowSettings
		End Function
		''' <summary>
		''' Speichert die Maxx Fenstereinstellungen die gelten, wenn Maxx als eigenständiges Fenster angezeigt wird.
		''' </summary>
		Public Shared Sub StoreMaxxWindowSettings(key As String, windowSettings As WindowSettings32_DTO)
			' The stores of MAXX_Benutzereinstellungen share one lock object. The lock serialises
			' only concurrent stores within this process.
			SyncLock _syncLockObject
				' These are declared outside the Using blocks but are only used inside them.
				Dim dataTable As DataTable
				Dim insertDataRow As Boolean

				Using db = DatabaseConnection32.CreateDataAccess()
					' The read and the write share one transaction, so the row found here is the
					' one updated or inserted.
					Using transaction = db.DBConnection.BeginTransaction()
						' Passing the transaction is needed because the query runs on a connection
						' that already has a transaction open.
						dataTable = db.GetDataTableMaxxUserSettings($"SELECT TOP 1 * From MAXX_Benutzereinstellungen WHERE BenutzerID = {Settings32.BenutzerID} AND Schluessel LIKE '{Replace(key, "'", "''")}'", transaction)
						Dim row As DataRow
						' The existing row is updated in place. Otherwise a new, detached row is
						' built from the table's schema.
						If dataTable.Rows.Count > 0 Then
							row = dataTable.Rows(0)
						Else
							row = dataTable.NewRow()
							' Only Jet needs defaults and a computed ID. On SQL Server the new row
							' goes to UpdateData without these two steps.
							If Not Settings32.UseSQLServer Then
								' DatensatzLeerstellen must run before SetAutoID, because it
								' writes 0 into ID and SetAutoID then overwrites it.
								DatensatzLeerstellen(dataTable, row)
								SetAutoID(dataTable, row, db, transaction)
							End If
							insertDataRow = True
						End If

						' User and key are written even on an existing row. This makes new and
						' existing rows take the same path.
						row("BenutzerID") = Settings32.BenutzerID
						row("Schluessel") = key
						row("Werte") = WindowSettings32_DTO.ToJson(windowSettings)

						' A row from NewRow is not part of the table until it is added, so
						' UpdateData would skip it.
						If insertDataRow Then
							dataTable.Rows.Add(row)
						End If

						' The commit comes last. If UpdateData throws, the Using block disposes
						' the transaction uncommitted.
						db.UpdateData(dataTable, transaction, Settings32.UseSQLServer)
						transaction.Commit()
					End Using
				End Using
			End SyncLock
		End Sub

		''' <summary>
		''' Lädt die Einstellungen des angemeldeten Benutzers die die Suchspalten und Suchwerte der MaxxBoxx betreffen.
		''' </summary>
		Public Shared Function GetMaxxBoxxUserSettings(key As String) As String
			Using db = DatabaseConnection32.CreateDataAccess()
				Dim dtMaxxBenutzereinstellungen = db.GetDataTableMaxxUserSettings($"SELECT TOP 1 * From MAXX_Benutzereinstellungen WHERE BenutzerID = {Settings32.BenutzerID} AND Schluessel LIKE '{Replace(key, "'", "''")}'")

				If dtMaxxBenutzereinstellungen.Rows.Count > 0 Then
					Return CStr(dtMaxxBenutzereinstellungen.Rows(0)("Werte"))
				End If
			End Using

			Return String.Empty

		End Function

		''' <summary>
		''' Speichert die Einstellungen des angemeldeten Benutzers die die Suchspalten und Suchwerte der MaxxBoxx betreffen.
		''' </summary>
		Public Shared Sub StoreMaxxBoxxUserSettings(key As String, userSettings As String)
			' Same lock and same read-modify-write sequence as the window settings store. Only the
			' Werte payload differs.
			SyncLock _syncLockObject
				Dim dataTable As DataTable
				Dim insertDataRow As Boolean

				Using db = DatabaseConnection32.CreateDataAccess()
					Using transaction = db.DBConnection.BeginTransaction()
						dataTable = db.GetDataTableMaxxUserSettings($"SELECT TOP 1 * From MAXX_Benutzereinstellungen WHERE BenutzerID = {Settings32.BenutzerID} AND Schluessel LIKE '{Replace(key, "'", "''")}'", transaction)
						Dim row As DataRow
						If dataTable.Rows.Count > 0 Then
							row = dataTable.Rows(0)
						Else
							row = dataTable.NewRow()
							If Not Settings32.UseSQLServer Then
								DatensatzLeerstellen(dataTable, row)
								SetAutoID(dataTable, row, db, transaction)
							End If
							insertDataRow = True
						End If

						row("BenutzerID") = Settings32.BenutzerID
						row("Schluessel") = key
						' The string is stored unchanged; GetMaxxBoxxUserSettings returns it the
						' same way.
						row("Werte") = userSettings

						If insertDataRow Then
							dataTable.Rows.Add(row)
						End If

						db.UpdateData(dataTable, transaction, Settings32.UseSQLServer)
						transaction.Commit()
					End Using
				End Using
			End SyncLock
		End Sub

		''' <summary>
		''' Lädt die Einstellungen des angemeldeten Benutzers unabhängig von der Maxxoberfläche.
		''' </summary>
		Public Shared Function GetMaxxUserSettings(key As String) As UserSettings

			Using db = DatabaseConnection32.CreateDataAccess()
				Dim dtMaxxBenutzereinstellungen = db.GetDataTableMaxxUserSettings($"SELECT TOP 1 * From MAXX_Benutzereinstellungen WHERE BenutzerID = {Settings32.BenutzerID} AND Schluessel LIKE '{Replace(key, "'", "''")}'")

				If dtMaxxBenutzereinstellungen.Rows.Count > 0 Then
					Return UserSettings.FromJson(CStr(dtMaxxBenutzereinstellungen.Rows(0)("Werte")))
				End If
			End Using

			' Nothing, not an empty object, signals that no row exists, so callers must check for
			' it.
			Return Nothing

		End Function

		''' <summary>
		''' Speichert die Einstellungen des angemeldeten Benutzers unabhängig von der Maxxoberfläche.
		''' </summary>
		Public Shared Sub StoreMaxxUserSetting(key As String, userSettings As UserSettings)
			SyncLock _syncLockObject
				Dim dataTable As DataTable
				Dim insertDataRow As Boolean

				Using db = DatabaseConnection32.CreateDataAccess()
					Using transaction = db.DBConnection.BeginTransaction()
						dataTable = db.GetDataTableMaxxUserSettings($"SELECT TOP 1 * From MAXX_Benutzereinstellungen WHERE BenutzerID = {Settings32.BenutzerID} AND Schluessel LIKE '{Replace(key, "'", "''")}'", transaction)
						Dim row As DataRow
						If dataTable.Rows.Count > 0 Then
							row = dataTable.Rows(0)
						Else
							row = dataTable.NewRow()
							If Not Settings32.UseSQLServer Then
								DatensatzLeerstellen(dataTable, row)
								SetAutoID(dataTable, row, db, transaction)
							End If
							insertDataRow = True
						End If

						row("BenutzerID") = Settings32.BenutzerID
						row("Schluessel") = key
						' The payload is serialised with UserSettings.ToJson, the counterpart of
						' FromJson in GetMaxxUserSettings.
						row("Werte") = UserSettings.ToJson(userSettings)

						If insertDataRow Then
							dataTable.Rows.Add(row)
						End If

						db.UpdateData(dataTable, transaction, Settings32.UseSQLServer)
						transaction.Commit()
					End Using
				End Using
			End SyncLock
		End Sub

		''' <summary>
		''' Maps the single MAXX_Einstellungen row onto a new ConfigurationSettings. If the table is
		''' empty, the object keeps its default values.
		''' </summary>
		Public Shared Function GetMaxxSettings() As ConfigurationSettings
			Dim configurationSettings As New ConfigurationSettings

			Using db = DatabaseConnection32.CreateDataAccess()
				Dim dtMaxxEinstellungen = db.GetDataTableMaxxSettings("SELECT TOP 1 * From MAXX_Einstellungen")

				If dtMaxxEinstellungen.Rows.Count > 0 Then
					Dim row = dtMaxxEinstellungen.Rows(0)

					configurationSettings.MaxxIsActivated = CBool(row("MaxxVerwenden"))
					configurationSettings.ApplicationID = CStr(row("ApplikationID"))
					configurationSettings.TenantName = CStr(row("Office365Tenant"))
					configurationSettings.SharePointURL = CStr(row("SharePointURL"))
					' The property RediretURL maps to the column UmleitungsURL, both here and in
					' the store.
					configurationSettings.RediretURL = CStr(row("UmleitungsURL"))
					configurationSettings.DocumentLibraryName = CStr(row("Bibliothek"))

				End If
			End Using

			Return configurationSettings
		End Function

		''' <summary>
		''' When disconnect is True, the license is left as it is and a fresh random Guid is written
		''' instead of databaseGuid. When it is False, the license is stored and the given Guid is
		''' kept.
		''' </summary>
		Public Shared Sub StoreMaxxSettings(configurationSettings As ConfigurationSettings, license As String, disconnect As Boolean, databaseGuid As Guid)
			Dim tempDbGuid = databaseGuid
			If Not disconnect Then
				' StoreLicense commits its own transaction on another connection first. A later
				' failure in the settings store does not undo it.
				StoreLicense(license)
			Else
				tempDbGuid = Guid.NewGuid()
			End If

			StoreMaxxSettings(configurationSettings, tempDbGuid)
		End Sub

		''' <summary>
		''' Writes every ConfigurationSettings field plus the database Guid into the first
		''' MAXX_Einstellungen row, or into a new row if none exists.
		''' </summary>
		Private Shared Sub StoreMaxxSettings(configurationSettings As ConfigurationSettings, databaseGuid As Guid)
			Dim dtMaxxEinstellungen As DataTable
			Dim insertDataRow As Boolean

			Using db = DatabaseConnection32.CreateDataAccess()
				Using transaction = db.DBConnection.BeginTransaction()
					dtMaxxEinstellungen = db.GetDataTableMaxxSettings("SELECT TOP 1 * From MAXX_Einstellungen", transaction)

					Dim rowMaxxEinstellungen As DataRow
					If dtMaxxEinstellungen.Rows.Count > 0 Then
						rowMaxxEinstellungen = dtMaxxEinstellungen.Rows(0)
					Else
						rowMaxxEinstellungen = dtMaxxEinstellungen.NewRow()
						If Not Settings32.UseSQLServer Then
							DatensatzLeerstellen(dtMaxxEinstellungen, rowMaxxEinstellungen)
							SetAutoID(dtMaxxEinstellungen, rowMaxxEinstellungen, db, transaction)
						End If
						insertDataRow = True
					End If

					With configurationSettings
						rowMaxxEinstellungen("MaxxVerwenden") = .MaxxIsActivated
						rowMaxxEinstellungen("SharePointURL") = .SharePointURL
						rowMaxxEinstellungen("Office365Tenant") = .TenantName
						rowMaxxEinstellungen("ApplikationID") = .ApplicationID
						rowMaxxEinstellungen("UmleitungsURL") = .RediretURL
						rowMaxxEinstellungen("Bibliothek") = .DocumentLibraryName
						' The Guid goes into the same row as the settings. GetDatabaseGuid reads
						' it back from there.
						rowMaxxEinstellungen("DatabaseGuid") = databaseGuid
					End With

					If insertDataRow Then
						dtMaxxEinstellungen.Rows.Add(rowMaxxEinstellungen)
					End If

					db.UpdateData(dtMaxxEinstellungen, transaction, Settings32.UseSQLServer)
					transaction.Commit()
				End Using
			End Using
		End Sub

#Region "License"
		''' <summary>
		''' The license table is read through CreateDataAccessBenutzer, not CreateDataAccess.
		''' SetAutoID therefore runs its MAX(ID) query on that connection too.
		''' </summary>
		Private Shared Sub StoreLicense(license As String)
			Dim dtMaxxEinstellungen As DataTable
			Dim insertDataRow As Boolean

			Using db = DatabaseConnection32.CreateDataAccessBenutzer()
				Using transaction = db.DBConnection.BeginTransaction()
					dtMaxxEinstellungen = db.GetDataTableMaxxLicense("SELECT TOP 1 * From LizenzMaxx", transaction)

					Dim rowMaxxEinstellungen As DataRow
					If dtMaxxEinstellungen.Rows.Count > 0 Then
						rowMaxxEinstellungen = dtMaxxEinstellungen.Rows(0)
					Else
						rowMaxxEinstellungen = dtMaxxEinstellungen.NewRow()
						If Not Settings32.UseSQLServer Then
							DatensatzLeerstellen(dtMaxxEinstellungen, rowMaxxEinstellungen)
							SetAutoID(dtMaxxEinstellungen, rowMaxxEinstellungen, db, transaction)
						End If
						insertDataRow = True
					End If

					' hier Lizenzen speichern
					rowMaxxEinstellungen("Lizenz") = license

					If insertDataRow Then
						dtMaxxEinstellungen.Rows.Add(rowMaxxEinstellungen)
					End If

					db.UpdateData(dtMaxxEinstellungen, transaction, Settings32.UseSQLServer)
					transaction.Commit()
				End Using
			End Using
		End Sub

		''' <summary>
		''' Returns the stored DatabaseGuid. A missing row or an unparsable value leaves dbGuid at
		''' Guid.Empty.
		''' </summary>
		Public Shared Function GetDatabaseGuid() As Guid
			Dim dbGuid As Guid

			Using db = DatabaseConnection32.CreateDataAccess()

				Dim dtMaxxEinstellungen = db.GetDataTableMaxxSettings("SELECT TOP 1 * From MAXX_Einstellungen")

				If dtMaxxEinstellungen.Rows.Count > 0 Then
					Guid.TryParse(dtMaxxEinstellungen.Rows(0)("DatabaseGuid").ToString(), dbGuid)
				End If
			End Using

			' Comparing with Nothing tests for Guid.Empty. In that case a new random Guid is
			' returned but not saved, so each such call yields a different value.
			If dbGuid = Nothing Then
				dbGuid = Guid.NewGuid()
			End If

			Return dbGuid
		End Function

		''' <summary>
		''' Returns String.Empty when LizenzMaxx has no row.
		''' </summary>
		Public Shared Function GetLicense() As String
			Dim license As String = String.Empty

			Using db = DatabaseConnection32.CreateDataAccessBenutzer()

				Dim dtMaxxLizenzen = db.GetDataTableMaxxLicense("SELECT TOP 1 * FROM LizenzMaxx")

				If dtMaxxLizenzen.Rows.Count > 0 Then
					Dim tempLizenz = CStr(dtMaxxLizenzen.Rows(0)("Lizenz"))
					license = tempLizenz
				End If
			End Using

			Return license
		End Function

#End Region

#Region "Helper methods"
		''' <summary>
		''' Gives every column of a new Jet row a non-null value: Guid.Empty for Guid, an empty
		''' string for String, the OLE Automation date 0 for Date, and 0 for any other type.
		''' </summary>
		Private Shared Sub DatensatzLeerstellen(DataTable As DataTable, DataRow As DataRow)
			For Each Column As DataColumn In DataTable.Columns
				Dim typ As Type = Column.DataType
				If typ Is GetType(Guid) Then
					DataRow(Column.ColumnName) = Guid.Empty
				ElseIf typ Is GetType(String) Then
					DataRow(Column.ColumnName) = String.Empty
				ElseIf typ Is GetType(Date) Then
					DataRow(Column.ColumnName) = Date.FromOADate(0)
				Else
					DataRow(Column.ColumnName) = 0
				End If
			Next
		End Sub

#End Region

#Region "DataTable Operations"

		''' <summary>
		''' Beim Einfügen von Datensätzen in eine Jet Datenbank muss die ID selbst berechnet werden, da die Feldeigenschaft 'AutoWert' nicht ausgewertet wird.
		''' </summary>
		''' <param name="dataTable">Die Datentabelle in die Einfügt werden soll.</param>
		''' <param name="row">Der einzufügende Datensatz.</param>
		''' <param name="db">Das Datenbankobjekt.</param>
		Private Shared Sub SetAutoID(dataTable As DataTable, row As DataRow, db As DatabaseConnection32, transaction As IDbTransaction)
			' Stays 0 when the table is empty or MAX returns DBNull, so the first row gets ID 1.
			Dim newID As Integer
			' The query runs inside the caller's transaction, so it sees rows already written in
			' that transaction.
			Dim dataTableSperre As DataTable = db.GetDataTableMaxxSettings($"SELECT MAX(ID) AS MaxID FROM {dataTable.TableName}", transaction)
			If dataTableSperre.Rows.Count > 0 AndAlso Not IsDBNull(dataTableSperre.Rows(0)("MaxID")) Then newID = CInt(dataTableSperre.Rows(0)("MaxID"))
			' Next ID is the highest existing ID plus one: a maximum of 41 gives 42.
			row("ID") = newID + 1
		End Sub

#End Region

	End Class
End Namespace
