' Carries the host's database settings across COM to DialogHelper, which reads the SQL Server
' fields when UseSQLServer is true and the JET file fields otherwise, and uses BenutzerID in both
' cases.
Imports System.Runtime.InteropServices
Imports MIVETIA.MaxxClient.Data

Namespace Data
''' <summary>
''' The fixed Guid keeps the COM class identity stable, and ClassInterfaceType.None exposes only
''' ISettings32_DTO.
''' </summary>
<Guid("7A6890B8-BF23-4217-8326-6148E5DD241E")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
Public Class Settings32_DTO
    Implements ISettings32_DTO

    Public Property UseSQLServer As Boolean Implements ISettings32_DTO.UseSQLServer

    Public Property JETFileName As String Implements ISettings32_DTO.JETFileName
    Public Property JETFileNameBenutzer As String Implements ISettings32_DTO.JETFileNameBenutzer

    Public Property SQLServerName As String Implements ISettings32_DTO.SQLServerName
    Public Property SQLDatabaseName As String Implements ISettings32_DTO.SQLDatabaseName
    Public Property SQLDatabaseNameBenutzer As String Implements ISettings32_DTO.SQLDatabaseNameBenutzer
    Public Property SQLUserName As String Implements ISettings32_DTO.SQLUserName
    Public Property SQLUserPassword As String Implements ISettings32_DTO.SQLUserPassword
    Public Property BenutzerID As Integer Implements ISettings32_DTO.BenutzerID
End Class
End Namespace
