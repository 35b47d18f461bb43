' COM-visible settings contract with a UseSQLServer switch, JET file names, SQL Server name,
' database, login fields and a BenutzerID.
Imports System.Runtime.InteropServices

Namespace Data
    <ComVisible(True)>
    Public Interface ISettings32_DTO
        Property UseSQLServer As Boolean
        Property JETFileName As String
        Property JETFileNameBenutzer As String
        Property SQLServerName As String
        Property SQLDatabaseName As String
        Property SQLDatabaseNameBenutzer As String
        Property SQLUserName As String
        Property SQLUserPassword As String
        Property BenutzerID As Integer
    End Interface
End Namespace
