Namespace Data
	''' <summary>
	''' All values are shared, so each call to an Initialze method overwrites the configuration that
	''' every caller and every instance sees. UseSQLServer decides which backend the data access
	''' code uses.
	''' </summary>
	Public Class Settings32

#Region "Properties"

		''' <summary>
		''' Wenn UseSQLServer = True, so wird die Datenbank auf einer SQL Server Datenbank gespeichert, andernfalls in einer Jet dateibasierenden Datenbank
		''' </summary>
		Friend Shared Property UseSQLServer As Boolean

		''' <summary>
		''' Bezeichnung des Namens der Mdb Datei, die die eigentlichen Tabellen enthält bei Verwendung einer Jet Datenbank.
		''' </summary>
		Friend Shared Property JETFileName As String

		''' <summary>
		''' Bezeichnung des Namens der Mdb Datei, die die Benutzerdaten enthält bei Verwendung einer Jet Datenbank.
		''' </summary>
		Friend Shared Property JETFileNameBenutzer As String


		''' <summary>
		''' Bezeichnung des Servers, der die Datenbank enthält bei Verwendung einer SQL Server Datenbank.
		''' </summary>
		Friend Shared Property SQLServerName As String

		''' <summary>
		''' Bezeichnung der SQL Datenbank, die die eigentlichen Tabellen enthält.
		''' </summary>
		Friend Shared Property SQLDatabaseName As String

		''' <summary>
		''' Bezeichnung der SQL Datenbank, die die Benutzerdaten enthält.
		''' </summary>
		Friend Shared Property SQLDatabaseNameBenutzer As String


		''' <summary>
		''' Bezeichnung des SQL Benutzerkontos das auf die SQL Server Datenbank zugreift.
		''' </summary>
		Friend Shared Property SQLUserName As String

		''' <summary>
		''' Passwort des SQL Benutzerkontos das auf die SQL Server Datenbank zugreift.
		''' </summary>
		Friend Shared Property SQLUserPassword As String

		''' <summary>
		''' Die Identifikation des angemeldeten Systembenutzers.
		''' </summary>
		Friend Shared Property BenutzerID As Integer

#End Region

#Region "Public Methods"
		Public Sub InitialzeJETDatabase(FileName As String, BenutzerID As Integer, Optional FileNameBenutzer As String = Nothing)
			Settings32.UseSQLServer = False

			Settings32.JETFileName = FileName
			' The user database named by the host wins; without one it is derived from FileName.
			Settings32.JETFileNameBenutzer = If(String.IsNullOrEmpty(FileNameBenutzer), GetFileName_BenutzerDB(FileName), FileNameBenutzer)
			Settings32.BenutzerID = BenutzerID

		End Sub

		Private Shared Function GetFileName_BenutzerDB(ByVal DatenBank_Filename As String) As String
			Dim Benutzer_Filename As String

			' The user database is always named Benutzer.mdb and sits beside the main database
			' file.
			Benutzer_Filename = IO.Path.Combine(IO.Path.GetDirectoryName(DatenBank_Filename), "Benutzer.mdb")
			' When the main file lies in a Kopien folder, the user database is taken from the
			' folder above it. For example, C:\Daten\Kopien\Haupt.mdb yields
			' C:\Daten\Benutzer.mdb.
			If Benutzer_Filename.Contains("\Kopien\") Then
				Benutzer_Filename = Benutzer_Filename.Replace("Kopien\", "")
			End If

			Return Benutzer_Filename
		End Function

		Public Sub InitialzeSQLDatabase(ServerName As String, UserName As String, Password As String, DatabaseName As String, DatabaseNameBenutzer As String, BenutzerID As Integer)
			Settings32.UseSQLServer = True

			Settings32.SQLServerName = ServerName
			Settings32.SQLUserName = UserName
			Settings32.SQLUserPassword = Password
			Settings32.SQLDatabaseName = DatabaseName
			Settings32.SQLDatabaseNameBenutzer = DatabaseNameBenutzer
			Settings32.BenutzerID = BenutzerID

		End Sub

#End Region

	End Class

End Namespace
