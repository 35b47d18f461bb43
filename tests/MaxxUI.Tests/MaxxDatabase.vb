Imports MySqlConnector

''' <summary>
''' The host's databases for these tests on MariaDB (user mivetia from .ci/run), created from the
''' schema files that ship with MIVETIA.MaxxClient and emptied for each test; the data access is pointed at them
''' the way the host does it (Settings32_DTO).
''' </summary>
Public Class MaxxDatabase
    Public Const Name As String = "maxxui_tests"
    Public Const NameBenutzer As String = "maxxui_tests_benutzer"

    Public Sub New()
        Environment.SetEnvironmentVariable("MIVETIA_DATABASE", "MariaDB")
        Dim schema = IO.Path.Combine(SourceRoot(), "MIVETIA.MaxxClient", "src", "Data")
        Execute("", $"CREATE DATABASE IF NOT EXISTS {Name}; CREATE DATABASE IF NOT EXISTS {NameBenutzer}")
        Execute(Name, IO.File.ReadAllText(IO.Path.Combine(schema, "Schema.sql")) & "TRUNCATE MAXX_Einstellungen; TRUNCATE MAXX_Benutzereinstellungen;")
        Execute(NameBenutzer, IO.File.ReadAllText(IO.Path.Combine(schema, "SchemaBenutzer.sql")) & "TRUNCATE LizenzMaxx;")
        Dim settings As New Settings32()
        settings.InitialzeSQLDatabase("127.0.0.1", "mivetia", "mivetia", Name, NameBenutzer, 7)
    End Sub

    Public Shared Function SourceRoot() As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(folder, "MIVETIA.sln"))
            folder = IO.Path.GetDirectoryName(folder.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    ''' <summary>The host's settings as it hands them to the COM classes.</summary>
    Public Shared Function Settings() As Settings32_DTO
        Return New Settings32_DTO With {.UseSQLServer = True, .SQLServerName = "127.0.0.1", .SQLUserName = "mivetia", .SQLUserPassword = "mivetia",
                                        .SQLDatabaseName = Name, .SQLDatabaseNameBenutzer = NameBenutzer, .BenutzerID = 7}
    End Function

    Public Shared Function Execute(database As String, sql As String) As Object
        Using connection As New MySqlConnection($"Server=127.0.0.1;User ID=mivetia;Password=mivetia;Database={database}")
            connection.Open()
            Using command As New MySqlCommand(sql, connection)
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function
End Class

<CollectionDefinition("Maxx", DisableParallelization:=True)>
Public Class MaxxCollection
End Class
