''' <summary>
''' Sites for the tests: each test gets a new site on the SharePoint stand-in, set up through the Web API stand-in
''' (started here in the test process unless MAXX_WEBAPI_URL names a running one).
''' </summary>
Friend Module Maxx
    ''' <summary>
    ''' NewSite's default library name and the one library OpenLibraryAsync opens. A site made with
    ''' another name needs DocumentLibrary.CreateDocumentLibraryAsync directly.
    ''' </summary>
    Public Const LibraryName As String = "Dokumente"

    ''' <summary>
    ''' Lazy runs the body once, on the first read of Value, so the server start and the shared
    ''' WebApiClient settings happen once per test process. The default Lazy mode also keeps
    ''' concurrent first reads to a single run.
    ''' </summary>
    Private ReadOnly Server As New Lazy(Of String)(
        Function()
            Dim url = Environment.GetEnvironmentVariable("MAXX_WEBAPI_URL")
            If url Is Nothing Then
                ' Port is 45000 plus process id modulo 1000, so between 45000 and 45999. For
                ' example, process 12345 gives 45345, so runs in different processes usually use
                ' different ports.
                Dim prefix = $"http://127.0.0.1:{45000 + Process.GetCurrentProcess().Id Mod 1000}/"
                MaxxWebApi.Program.Start(prefix)
                url = prefix & "api/"
            End If
            WebApiClient.UrlLocal = url
            WebApiClient.Environment = WebApiEnvironment.Local
            DocumentCache.Initialize(ProgramKey.Fakt)
            Return url
        End Function)

    Public Function NewSite(Optional libraryName As String = LibraryName) As WebApiClient
        ' Reading Value forces the one-time startup before any client is created; the value itself
        ' is not needed.
        Dim unused = Server.Value
        ' A new GUID in the site URL gives every call its own site, so tests never see each
        ' other's documents.
        Dim settings As New ConfigurationSettings With {.SharePointURL = $"https://contoso.sharepoint.test/sites/t{Guid.NewGuid():N}",
            .TenantName = "contoso", .ApplicationID = Guid.NewGuid().ToString(), .DocumentLibraryName = libraryName}
        Dim api As New WebApiClient(settings, ProgramKey.Fakt, Guid.NewGuid())
        ' Blocks on the asynchronous setup so NewSite can stay synchronous and return a ready
        ' site.
        api.SiteSetupAsync(New SiteSetup With {.DocumentLibraryName = libraryName}).GetAwaiter().GetResult()
        Return api
    End Function

    Public Function SignIn(api As WebApiClient, Optional user As String = "anna@contoso.test") As ClientContext
        Return ClientContext.CreateClientContextAsync(api.CurrentSettings.SharePointURL, user, "secret").GetAwaiter().GetResult()
    End Function

    ''' <summary>Opens the library as the list screen does: items, choices, users and keywords.</summary>
    Public Async Function OpenLibraryAsync(api As WebApiClient, client As ClientContext) As Task(Of DocumentLibrary)
        Dim library = Await DocumentLibrary.CreateDocumentLibraryAsync(New DocumentLibraryDefinition(client, LibraryName))
        Dim users = MIVETIA.UserCollection.CreateUserCollection(Await api.GetUserInfosAsync(), Await api.GetUserGroupInfos(True))
        Dim keywords = (Await api.GetKeywords()).Select(Function(k) New Taxonomy.KeywordItem(k.TermGuid, k.Name))
        Await library.InitializeChoiceItemsAsync(users, keywords)
        Return library
    End Function

    ''' <summary>
    ''' Without a priority the document keeps what CreateDocument set. The saved object is returned,
    ''' so callers can read values the save filled in, such as UniqueId.
    ''' </summary>
    Public Async Function UploadAsync(library As DocumentLibrary, name As String, text As String, Optional priority As String = Nothing) As Task(Of DocumentItem)
        Dim document = library.CreateDocument(name, Encoding.UTF8.GetBytes(text), False)
        If priority IsNot Nothing Then document.Priority = priority
        Await document.ExecuteUpdateAsync()
        Return document
    End Function
End Module
