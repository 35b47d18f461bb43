' The host's MaxxClient part (Fakt32 stand-in): creates the MaxxClient COM classes late bound, as the
' VB6 host does, hands them its database settings, and answers their callbacks (Fakt32Maxx below).
' Its database is MariaDB (the SQL Server stand-in); connection data from MAXX_DB_* settings.
Partial Public Module HostCommands

    Private Function Setting(name As String, defaultValue As String) As String
        Return If(Environment.GetEnvironmentVariable(name), defaultValue)
    End Function

    ''' <summary>
    ''' The host's database settings as the COM class Settings32_DTO (SQL Server, here on MariaDB).
    ''' </summary>
    Public Function MaxxDatabaseSettings() As Object
        If Environment.GetEnvironmentVariable("MIVETIA_DATABASE") Is Nothing Then Environment.SetEnvironmentVariable("MIVETIA_DATABASE", "MariaDB")
        Dim settings = CreateObject("MIVETIA.MaxxClient.Data.Settings32_DTO")
        settings.UseSQLServer = True
        settings.SQLServerName = Setting("MAXX_DB_SERVER", "127.0.0.1")
        settings.SQLUserName = Setting("MAXX_DB_USER", "mivetia")
        settings.SQLUserPassword = Setting("MAXX_DB_PASSWORD", "mivetia")
        settings.SQLDatabaseName = Setting("MAXX_DB_NAME", "fakt32")
        settings.SQLDatabaseNameBenutzer = Setting("MAXX_DB_BENUTZER", "fakt32_benutzer")
        settings.BenutzerID = CInt(Setting("MAXX_BENUTZER_ID", "1"))
        Return settings
    End Function

    ''' <summary>
    ''' WebApiClient32 as the host sets it up at start: environment (MAXX_ENVIRONMENT, default Local
    ''' = 3, the replacement on this machine) and database.
    ''' </summary>
    Private Function MaxxWebApiClient() As Object
        Dim client = CreateObject("MIVETIA.MaxxClient.WebApiClient32")
        client.InitializeEnvironment(CInt(Setting("MAXX_ENVIRONMENT", "3")))
        client.Initialize(MaxxDatabaseSettings())
        Return client
    End Function

    ''' <summary>
    ''' The host goes on running after an unawaited sync call; the stand-in waits MAXX_HOST_WAIT ms
    ''' so that the call reaches the Web API before the process ends.
    ''' </summary>
    Private Sub MaxxHostRunsOn()
        Threading.Thread.Sleep(CInt(Setting("MAXX_HOST_WAIT", "3000")))
    End Sub

    ''' <summary>
    ''' MaxxEinrichten &lt;siteUrl&gt; [licence]: what the settings dialog (WPF) stores, for the stand-in's own
    ''' database: the MAXX tables from the schema that ships with MIVETIA.MaxxClient, the site's library set up on the Web API,
    ''' maxx switched on with the site and the licence given (none without it).
    ''' </summary>
    Public Sub MaxxEinrichten(args As String())
        Dim host = MaxxDatabaseSettings()
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(folder, "MIVETIA.sln"))
            folder = IO.Path.GetDirectoryName(folder.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        For Each database In {New With {.Name = CStr(host.SQLDatabaseName), .Schema = "Schema.sql"}, New With {.Name = CStr(host.SQLDatabaseNameBenutzer), .Schema = "SchemaBenutzer.sql"}}
            Using connection As New SqlOnMariaDb.MariaDbConnection(host.SQLServerName, Nothing, host.SQLUserName, host.SQLUserPassword, 15)
                connection.Open()
                For Each statement In {$"CREATE DATABASE IF NOT EXISTS {database.Name}", $"USE {database.Name}",
                                 IO.File.ReadAllText(IO.Path.Combine(folder, "MIVETIA.MaxxClient", "src", "Data", database.Schema))}
                    Using command = connection.CreateCommand()
                        command.CommandText = statement
                        command.ExecuteNonQuery()
                    End Using
                Next
            End Using
        Next
        Dim client = MaxxWebApiClient()
        Dim settings As New MIVETIA.MaxxClient.Management.ConfigurationSettings With {.MaxxIsActivated = True, .SharePointURL = args(0),
            .TenantName = "fakt32", .ApplicationID = "fakt32", .RediretURL = "http://localhost/", .DocumentLibraryName = "Dokumente"}
        Dim databaseGuid = MIVETIA.MaxxClient.Data.DataAccess32.GetDatabaseGuid()
        Call New MIVETIA.MaxxClient.WebApiClient(settings, MIVETIA.MaxxClient.DataContracts.ProgramKey.Maxx, databaseGuid).
            SiteSetupAsync(New MIVETIA.MaxxClient.DataContracts.SiteSetup With {.DocumentLibraryName = settings.DocumentLibraryName}).GetAwaiter().GetResult()
        MIVETIA.MaxxClient.Data.DataAccess32.StoreMaxxSettings(settings, If(args.Length > 1, args(1), String.Empty), False, databaseGuid)
        Console.WriteLine($"maxx eingerichtet: {settings.SharePointURL}")
    End Sub

    ''' <summary>maxx-Kontakt: MaxxKontaktAktualisieren &lt;adressenID&gt; (address of the host's data)</summary>
    Public Sub MaxxKontaktAktualisieren(args As String())
        MaxxWebApiClient().UpdateKontaktItem(Fakt32Maxx.Adresse(CInt(args(0))))
        MaxxHostRunsOn()
    End Sub

    Public Sub MaxxKontaktLoeschen(args As String())
        MaxxWebApiClient().UpdateOrDeleteKontaktInfo(CInt(args(0)))
        MaxxHostRunsOn()
    End Sub

    Public Sub MaxxKontaktDokumente(args As String())
        Console.WriteLine(MaxxWebApiClient().GetKontaktDocumentsExists(CInt(args(0))))
    End Sub

    Public Sub MaxxAdresseVerknuepft(args As String())
        Console.WriteLine(MaxxWebApiClient().GetAdressIDhasLink(CInt(args(0))))
    End Sub

    ''' <summary>MaxxKontakteZusammenfuehren &lt;quelleID&gt; &lt;zielID&gt;</summary>
    Public Sub MaxxKontakteZusammenfuehren(args As String())
        MaxxWebApiClient().MergeKontakt(Fakt32Maxx.Adresse(CInt(args(0))), Fakt32Maxx.Adresse(CInt(args(1))))
        MaxxHostRunsOn()
    End Sub

    Public Sub MaxxProduktAktualisieren(args As String())
        MaxxWebApiClient().UpdateProduktItem(Fakt32Maxx.Produkt(CInt(args(0))))
        MaxxHostRunsOn()
    End Sub

    Public Sub MaxxProduktLoeschen(args As String())
        MaxxWebApiClient().UpdateOrDeleteProduktInfo(CInt(args(0)))
        MaxxHostRunsOn()
    End Sub

    Public Sub MaxxProduktDokumente(args As String())
        Console.WriteLine(MaxxWebApiClient().GetProduktDocumentsExists(CInt(args(0))))
    End Sub

    Public Sub MaxxVerbindungEntfernen(args As String())
        MaxxWebApiClient().RemoveMaxxConnection()
    End Sub

    Public Sub MaxxCacheLeeren(args As String())
        CreateObject("MIVETIA.MaxxClient.MaxxCacheHelper").ClearMaxxCache()
        MaxxHostRunsOn()
    End Sub

    Public Sub MaxxBoxxZuruecksetzen(args As String())
        CreateObject("MIVETIA.MaxxClient.MaxxBoxxHelper32").ResetMaxxBoxx()
    End Sub

    Public Sub MaxxBoxxBenachrichtigung(args As String())
        Console.WriteLine(CreateObject("MIVETIA.MaxxClient.MaxxBoxxHelper32").NotificationIsEnabled(MaxxDatabaseSettings()))
    End Sub

    ''' <summary>
    ''' Settings dialogs: MaxxDialog &lt;ShowKategorien|ShowOnBoardingEinstellungen|ShowBenutzer|ShowBenutzergruppen&gt;.
    ''' WPF: runs on Windows only (Mono has no WPF).
    ''' </summary>
    Public Sub MaxxDialog(args As String())
        RunOnStaThread(Sub() CallByName(CreateObject("MIVETIA.MaxxClient.DialogHelper"), args(0), CallType.Method, New Fakt32Maxx()))
    End Sub

    ''' <summary>The host's user interface thread: the MaxxClient screens need a single-threaded apartment.</summary>
    Private Sub RunOnStaThread(action As Action)
        Dim failure As Exception = Nothing
        Dim thread As New Threading.Thread(Sub()
                                               Try
                                                   action()
                                               Catch ex As Exception
                                                   failure = ex
                                               End Try
                                           End Sub)
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then Throw failure
    End Sub

    ''' <summary>
    ''' The document list on a host window: MaxxListe &lt;0 Liste|1 Datei|2 E-Mail|3 Boxx&gt; [adressenID].
    ''' WPF inside WinForms: runs on Windows only (Mono has no WPF).
    ''' </summary>
    Public Sub MaxxListe(args As String())
        RunOnStaThread(Sub() ShowListe(args))
    End Sub

    Private Sub ShowListe(args As String())
        Dim form As New Windows.Forms.Form With {.Text = "Fakt32", .Width = 1124, .Height = 868}
        Dim host As New Fakt32Maxx With {.MainWindow = form}
        Dim control As Object = CreateObject("MIVETIA.MaxxClient.DocumentListControl")
        control.Dock = Windows.Forms.DockStyle.Fill
        form.Controls.Add(CType(control, Windows.Forms.Control))
        AddHandler form.Shown, Sub() CallByName(control, "Initialize", CallType.Method, host,
                                                 If(args.Length > 1, Fakt32Maxx.Adresse(CInt(args(1))), Nothing), Nothing, CInt(args(0)))
        AddHandler form.FormClosing, Sub()
                                         control.StoreWindowSettings(control.GetWindowSettings())
                                         control.OnDisposing()
                                     End Sub
        Windows.Forms.Application.Run(form)
    End Sub

End Module

''' <summary>
''' The host object the MaxxClient calls back late bound (FaktMainWindow_*, GetDatabaseSettings, the
''' address and product pickers and infos, notifications), answered from the stand-in's own data.
''' </summary>
Public Class Fakt32Maxx

    Public Shared ReadOnly Adressen As New Dictionary(Of Integer, String()) From {
        {1, {"Muster GmbH", "Hauptplatz 1", "4020", "Linz", "AT", "office@muster.example"}},
        {2, {"Beispiel KG", "Ringstraße 5", "1010", "Wien", "AT", "info@beispiel.example"}},
        {3, {"Muster Gesellschaft mbH", "Hauptplatz 1", "4020", "Linz", "AT", "buero@muster.example"}}}

    Public Shared ReadOnly Produkte As New Dictionary(Of Integer, String()) From {
        {10, {"A-100", "Druckerpapier A4", "4.5"}},
        {11, {"A-200", "Toner schwarz", "59.9"}}}

    Public Property MainWindow As Windows.Forms.Form

    Public Shared Function Adresse(id As Integer) As Object
        If Not Adressen.ContainsKey(id) Then Return Nothing
        Dim a = Adressen(id)
        Dim info = CreateObject("MIVETIA.MaxxClient.AddressInfo32_DTO")
        info.ID = id
        info.Name = a(0)
        info.Strasse = a(1)
        info.Postleitzahl = a(2)
        info.Ort = a(3)
        info.Land = a(4)
        info.EmailAddress = a(5)
        Return info
    End Function

    Public Shared Function Produkt(id As Integer) As Object
        If Not Produkte.ContainsKey(id) Then Return Nothing
        Dim p = Produkte(id)
        Dim info = CreateObject("MIVETIA.MaxxClient.ProduktInfo32_DTO")
        info.ID = id
        info.VollstaendigeProduktnummer = p(0)
        info.Kurztext = p(1)
        info.VKNetto = Double.Parse(p(2), Globalization.CultureInfo.InvariantCulture)
        Return info
    End Function

    ''' <summary>A VB6 Long, as the host hands it.</summary>
    Public ReadOnly Property FaktMainWindow_hWnd As Integer
        Get
            Return If(MainWindow Is Nothing, 0, MainWindow.Handle.ToInt32())
        End Get
    End Property

    Public ReadOnly Property FaktMainWindow_Height As Integer
        Get
            Return If(MainWindow Is Nothing, 0, MainWindow.Height)
        End Get
    End Property

    Public ReadOnly Property FaktMainWindow_Width As Integer
        Get
            Return If(MainWindow Is Nothing, 0, MainWindow.Width)
        End Get
    End Property

    Public Function GetDatabaseSettings() As Object
        Return MaxxDatabaseSettings()
    End Function

    Public Sub CloseMaxxWindowOnInitializeFailure()
        Console.WriteLine("host: CloseMaxxWindowOnInitializeFailure")
        If MainWindow IsNot Nothing Then MainWindow.Close()
    End Sub

    Public Sub OnMaxxUIClosed()
        Console.WriteLine("host: OnMaxxUIClosed")
        If MainWindow IsNot Nothing Then MainWindow.Close()
    End Sub

    Public Sub DetachAtach()
        Console.WriteLine("host: DetachAtach")
    End Sub

    Public Sub RefreshCountUnreadDocuments(count As Integer)
        Console.WriteLine("host: unread documents " & count)
    End Sub

    ''' <summary>The address picker: the host's first address.</summary>
    Public Function ShowAdressesAndGetAdressInfoValues() As Object
        Return Adresse(Adressen.Keys.First())
    End Function

    Public Function GetAdressInfo(id As Integer) As Object
        Return Adresse(id)
    End Function

    Public Function GetKontaktInfoByEmailAddress(email As String) As Object
        Dim found = Adressen.Where(Function(a) String.Equals(a.Value(5), email, StringComparison.OrdinalIgnoreCase)).Select(Function(a) a.Key).ToList()
        Return If(found.Count = 0, Nothing, Adresse(found(0)))
    End Function

    Public Function ShowProductsAndGetProductInfoValues() As Object
        Return Produkt(Produkte.Keys.First())
    End Function

    Public Function GetProduktInfo(id As Integer) As Object
        Return Produkt(id)
    End Function

    Public Sub UpdateKontaktEmailAddress(id As Long, email As String)
        If Adressen.ContainsKey(CInt(id)) Then Adressen(CInt(id))(5) = email
    End Sub

    Public Sub ShowKontaktStammdaten(id As Integer)
        Console.WriteLine("host: Adresse " & id)
    End Sub

    Public Sub ShowArtikelStammdaten(id As Integer)
        Console.WriteLine("host: Artikel " & id)
    End Sub
End Class
