' One site store and the shared caches of the business logic: the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-ins the MaxxClient reaches, started once for the test run: the SharePoint site store
''' in a folder of its own and the Web API stand-in in this process on a free loopback port. Each
''' test sets up a document library of its own; tests start signed in (the ADAL sign-in is not
''' here) as one SharePoint user.
''' </summary>
Public NotInheritable Class MaxxSite
    Public Const SiteUrl As String = "https://maxx.test/sites/dokumente"
    Public Const UserName As String = "anna@maxx.test"

    Private Shared ReadOnly Started As New Lazy(Of Boolean)(AddressOf Start)

    Private Shared Function Start() As Boolean
        Environment.SetEnvironmentVariable("MAXX_SHAREPOINT_STORE", IO.Path.Combine(IO.Path.GetTempPath(), "maxx-tests-" & Guid.NewGuid().ToString("N")))
        ' A port of its own (the CI's stand-in has 44353, tests/MaxxClient.Tests 45000-45999).
        Dim port = 47000 + Diagnostics.Process.GetCurrentProcess().Id Mod 900
        Do
            Try
                MaxxWebApi.Program.Start($"http://127.0.0.1:{port}/")
                Exit Do
            Catch ex As Exception When port < 47999
                port += 1
            End Try
        Loop
        WebApiClient.Environment = WebApiEnvironment.Local
        WebApiClient.UrlLocal = $"http://127.0.0.1:{port}/api/"
        Return True
    End Function

    ''' <summary>A host data service for a document library of the site, set up through the Web API.</summary>
    Public Shared Async Function NewLibraryAsync(libraryName As String) As Task(Of TestDataService)
        Dim dummy = Started.Value
        Dim data As New TestDataService With {.Settings = New ConfigurationSettings With {
            .SharePointURL = SiteUrl, .TenantName = "maxx", .ApplicationID = Guid.NewGuid().ToString(),
            .RediretURL = "urn:ietf:wg:oauth:2.0:oob", .DocumentLibraryName = libraryName}}
        Await NewWebApiClient(data).SiteSetupAsync(New SiteSetup With {.DocumentLibraryName = libraryName})
        ' Documents go into a container (a folder of the library).
        Dim library = Await DocumentLibrary.CreateDocumentLibraryAsync(New DocumentLibraryDefinition(Await SignInAsync(), libraryName))
        Dim folder = library.CreateFolder()
        folder.Name = "Eingang"
        Await folder.ExecuteUpdateAsync()
        Return data
    End Function

    Public Shared Function NewWebApiClient(data As TestDataService) As WebApiClient
        Return New WebApiClient(data.Settings, data.ProgramKey, data.DatabaseGuid)
    End Function

    Public Shared Function SignInAsync() As Task(Of ClientContext)
        Return ClientContext.CreateClientContextAsync(SiteUrl, UserName, "kennwort")
    End Function

    ''' <summary>The document list as the host opens it, from the point where the user has signed in.</summary>
    Public Shared Async Function OpenListAsync(data As TestDataService, messages As TestMessageService) As Task(Of DocumentListViewModel(Of Object))
        Return Await DocumentListViewModel(Of Object).CreateDocumentListViewModelAsync(messages, data, NewWebApiClient(data), Await SignInAsync())
    End Function

    ''' <summary>Uploads a document through the library; its content is its name unless given.</summary>
    Public Shared Async Function UploadAsync(library As DocumentLibrary, name As String, Optional fill As Action(Of DocumentItem) = Nothing, Optional content As Byte() = Nothing) As Task(Of DocumentItem)
        Dim document = library.CreateDocument(name, If(content, Text.Encoding.UTF8.GetBytes(name)), False)
        fill?.Invoke(document)
        Await document.ExecuteUpdateAsync()
        Return document
    End Function

    ''' <summary>Waits for work that a view model started without returning a task.</summary>
    ''' <summary>A .msg file as Outlook saves a mail sent from the user's own mailbox (no transport headers).</summary>
    Public Shared Function NewMessage(recipient As String, subject As String) As Byte()
        Using content As New IO.MemoryStream
            Using email As New MsgKit.Email(New MsgKit.Sender(UserName, "Anna"), subject)
                email.Recipients.AddTo(recipient, recipient)
                email.BodyText = "Bitte liefern."
                email.Save(content)
            End Using
            Return content.ToArray()
        End Using
    End Function

    Public Shared Async Function WaitUntilAsync(condition As Func(Of Boolean)) As Task
        Dim until = Date.UtcNow.AddSeconds(20)
        Do Until condition()
            If Date.UtcNow > until Then Throw New TimeoutException()
            Await Task.Delay(20)
        Loop
    End Function
End Class
