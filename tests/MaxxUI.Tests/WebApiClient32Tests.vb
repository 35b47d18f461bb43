Imports System.Text
Imports MIVETIA.MaxxClient.Document
Imports MIVETIA.MaxxClient.List.Kontakt
Imports MIVETIA.MaxxClient.List.Produkt
Imports MIVETIA.MaxxClient.Management

''' <summary>
''' The master-data sync as the host runs it: WebApiClient32 through its COM interface, the host's
''' settings and licence on MariaDB, a new site on the Web API and SharePoint stand-ins per test.
''' </summary>
<Collection("Maxx")>
Public Class WebApiClient32Tests
    ''' <summary>
    ''' Started at most once per process. If MAXX_WEBAPI_URL is set, that URL is used as given.
    ''' Otherwise the server starts here on port 46000 plus the process id mod 1000; Mod binds
    ''' tighter than +, so pid 12345 gives 46345. "api/" is then appended to the prefix.
    ''' </summary>
    Friend Shared ReadOnly Server As New Lazy(Of String)(
        Function()
            Dim url = Environment.GetEnvironmentVariable("MAXX_WEBAPI_URL")
            If url Is Nothing Then
                Dim prefix = $"http://127.0.0.1:{46000 + Process.GetCurrentProcess().Id Mod 1000}/"
                MaxxWebApi.Program.Start(prefix)
                url = prefix & "api/"
            End If
            ' Both branches set the shared UrlLocal, which every WebApiClient in Local mode then
            ' uses.
            WebApiClient.UrlLocal = url
            Return url
        End Function)

    ''' <summary>The host's stored licence: the tests' own string, which nothing on these paths validates.</summary>
    Private Const TestLicence As String = "licence of the test"

    ''' <summary>
    ''' xUnit makes a new instance for each test, so whatever this constructor prepares is redone
    ''' for every test.
    ''' </summary>
    Private ReadOnly _database As New MaxxDatabase()
    Private ReadOnly _settings As ConfigurationSettings
    Private ReadOnly _site As WebApiClient
    Private ReadOnly _host As IWebApiClient32

    ''' <summary>
    ''' Each test gets a fresh site with its own URL and database Guid. The host's settings are
    ''' stored as activated with the test licence, and the host is initialized last, after the site
    ''' exists and the settings are stored.
    ''' </summary>
    Public Sub New()
        Dim unused = Server.Value
        _host = New WebApiClient32()
        _host.InitializeEnvironment(MaxxApiEnvironment.Local)
        _settings = New ConfigurationSettings With {.MaxxIsActivated = True, .SharePointURL = $"https://contoso.sharepoint.test/sites/h{Guid.NewGuid():N}",
            .TenantName = "contoso", .ApplicationID = Guid.NewGuid().ToString(), .RediretURL = "https://localhost/", .DocumentLibraryName = "Dokumente"}
        _site = New WebApiClient(_settings, ProgramKey.Fakt, Guid.NewGuid())
        ' A constructor cannot await, so GetAwaiter().GetResult() blocks; a failure surfaces as
        ' the original exception rather than an AggregateException.
        _site.SiteSetupAsync(New SiteSetup With {.DocumentLibraryName = "Dokumente"}).GetAwaiter().GetResult()
        DataAccess32.StoreMaxxSettings(_settings, TestLicence, False, Guid.NewGuid())
        _host.Initialize(MaxxDatabase.Settings())
    End Sub

    ''' <summary>
    ''' Every address gets the same Ort, so tests differ only by ID and Name.
    ''' </summary>
    Private Shared Function Adresse(id As Integer, name As String) As AddressInfo32_DTO
        Return New AddressInfo32_DTO With {.ID = id, .Name = name, .Ort = "Linz"}
    End Function

    ''' <summary>The sync calls return before they are sent: wait until the stand-in shows the change.</summary>
    Private Shared Sub Eventually(condition As Func(Of Boolean))
        Dim deadline = Date.Now.AddSeconds(20)
        While Not condition()
            If Date.Now > deadline Then Assert.Fail("the Web API stand-in did not get the change")
            Threading.Thread.Sleep(200)
        End While
    End Sub

    ''' <summary>
    ''' Looks the contact up by the host's address ID; tests treat Nothing as "not on the site".
    ''' </summary>
    Private Function Kontakt(faktAdressenId As Integer) As KontaktInfo
        Return _site.GetKontaktInfoAsync(Nothing, faktAdressenId).GetAwaiter().GetResult()
    End Function

    ''' <summary>A document in the site's library that refers to the contact or product.</summary>
    Private Sub UploadReferringTo(kontaktId As Integer?, produktId As Integer?)
        ' Each call signs in again as the same fixed user, so the document's references are
        ' written with that user's context.
        Dim client = ClientContext.CreateClientContextAsync(_settings.SharePointURL, "anna@contoso.test", "secret").GetAwaiter().GetResult()
        Dim library = DocumentLibrary.CreateDocumentLibraryAsync(New DocumentLibraryDefinition(client, "Dokumente")).GetAwaiter().GetResult()
        Dim document = library.CreateDocument($"Brief {Guid.NewGuid():N}.txt", Encoding.UTF8.GetBytes("Brief"), False)
        If kontaktId.HasValue Then document.AddKontakt(KontaktLibrary.CreateKontaktLibraryAsync(client).GetAwaiter().GetResult().GetListItemAsync(Nothing, kontaktId).GetAwaiter().GetResult())
        If produktId.HasValue Then document.AddProdukt(ProduktLibrary.CreateProduktLibraryAsync(client).GetAwaiter().GetResult().GetListItemAsync(Nothing, produktId).GetAwaiter().GetResult())
        ' One update writes the document together with any contact or product reference added
        ' above.
        document.ExecuteUpdateAsync().GetAwaiter().GetResult()
    End Sub

    <Fact>
    Public Sub ContactSyncedFromTheHostIsFoundWithItsDocumentsAndDeleted()
        _host.UpdateKontaktItem(Adresse(1, "Muster GmbH"))
        Eventually(Function() Kontakt(1) IsNot Nothing)
        Assert.Equal("Muster GmbH", Kontakt(1).Title)
        ' Until a document refers to the contact, both checks report False for a contact that
        ' exists.
        Assert.False(_host.GetKontaktDocumentsExists(1))
        Assert.False(_host.GetAdressIDhasLink(1))

        UploadReferringTo(1, Nothing)
        ' The upload has finished before this line, so no polling is needed, unlike the host's own
        ' sync calls.
        Assert.True(_host.GetKontaktDocumentsExists(1))

        ' Unlike contact 1, this record is written by the site itself with a WorxxKontaktId, and
        ' the host then reports a link for address 2.
        _site.UpdateKontaktInfoAsync(New KontaktInfo With {.Title = "Beispiel KG", .WorxxKontaktId = 7, .FaktAdressenId = 2}).GetAwaiter().GetResult()
        Assert.True(_host.GetAdressIDhasLink(2))

        _host.UpdateKontaktItem(Adresse(3, "Alt GmbH"))
        Eventually(Function() Kontakt(3) IsNot Nothing)
        ' For address 3 this call ends in deletion, as the following wait expects.
        _host.UpdateOrDeleteKontaktInfo(3)
        Eventually(Function() Kontakt(3) Is Nothing)
    End Sub

    <Fact>
    Public Sub MergedContactsKeepTheDocumentsOfBoth()
        _host.UpdateKontaktItem(Adresse(1, "Muster GmbH"))
        _host.UpdateKontaktItem(Adresse(3, "Muster Gesellschaft mbH"))
        ' Both contacts must exist on the site before the merge, or the merge would have nothing
        ' to move.
        Eventually(Function() Kontakt(1) IsNot Nothing AndAlso Kontakt(3) IsNot Nothing)
        UploadReferringTo(1, Nothing)

        ' Merging 1 into 3 removes contact 1, and the document that referred to 1 now counts for
        ' 3.
        _host.MergeKontakt(Adresse(1, "Muster GmbH"), Adresse(3, "Muster Gesellschaft mbH"))
        Eventually(Function() Kontakt(1) Is Nothing)
        Assert.True(_host.GetKontaktDocumentsExists(3))
    End Sub

    <Fact>
    Public Sub ProductSyncedFromTheHostIsFoundWithItsDocumentsAndDeleted()
        Dim produkt = New ProduktInfo32_DTO With {.ID = 10, .VollstaendigeProduktnummer = "A-100", .Kurztext = "Druckerpapier A4"}
        _host.UpdateProduktItem(produkt)
        Dim client = ClientContext.CreateClientContextAsync(_settings.SharePointURL, "anna@contoso.test", "secret").GetAwaiter().GetResult()
        Dim produkte = ProduktLibrary.CreateProduktLibraryAsync(client).GetAwaiter().GetResult()
        ' There is no product counterpart of Kontakt, so the product list is queried directly.
        Eventually(Function() produkte.GetListItemAsync(Nothing, 10).GetAwaiter().GetResult() IsNot Nothing)
        Assert.False(_host.GetProduktDocumentsExists(10))

        UploadReferringTo(Nothing, 10)
        Assert.True(_host.GetProduktDocumentsExists(10))

        _host.UpdateProduktItem(New ProduktInfo32_DTO With {.ID = 11, .VollstaendigeProduktnummer = "A-200", .Kurztext = "Toner"})
        Eventually(Function() produkte.GetListItemAsync(Nothing, 11).GetAwaiter().GetResult() IsNot Nothing)
        _host.UpdateOrDeleteProduktInfo(11)
        Eventually(Function() produkte.GetListItemAsync(Nothing, 11).GetAwaiter().GetResult() Is Nothing)
    End Sub

    <Fact>
    Public Sub ContactDocumentsCheckPassesOverAProductDocument()
        _host.UpdateKontaktItem(Adresse(1, "Muster GmbH"))
        _host.UpdateProduktItem(New ProduktInfo32_DTO With {.ID = 10, .VollstaendigeProduktnummer = "A-100", .Kurztext = "Druckerpapier A4"})
        Dim client = ClientContext.CreateClientContextAsync(_settings.SharePointURL, "anna@contoso.test", "secret").GetAwaiter().GetResult()
        Dim produkte = ProduktLibrary.CreateProduktLibraryAsync(client).GetAwaiter().GetResult()
        Eventually(Function() Kontakt(1) IsNot Nothing AndAlso produkte.GetListItemAsync(Nothing, 10).GetAwaiter().GetResult() IsNot Nothing)
        ' This document refers only to product 10, so the contact check below must not count it.
        UploadReferringTo(Nothing, 10)

        Assert.False(_host.GetKontaktDocumentsExists(1))
        UploadReferringTo(1, Nothing)
        Assert.True(_host.GetKontaktDocumentsExists(1))
    End Sub

    <Fact>
    Public Sub MaxxSwitchedOffSendsNothing()
        ' Stored again after the host was initialized; the test expects the host's later calls to
        ' follow the new value.
        _settings.MaxxIsActivated = False
        DataAccess32.StoreMaxxSettings(_settings, TestLicence, False, Guid.NewGuid())

        _host.UpdateKontaktItem(Adresse(1, "Muster GmbH"))
        _host.UpdateProduktItem(New ProduktInfo32_DTO With {.ID = 10, .Kurztext = "Druckerpapier A4"})
        ' Polling cannot prove that something never arrives, so the test waits a fixed 1.5 s and
        ' then checks once.
        Threading.Thread.Sleep(1500)

        Assert.Null(Kontakt(1))
        Assert.False(_host.GetKontaktDocumentsExists(1))
        Assert.False(_host.GetAdressIDhasLink(1))
    End Sub

    <Fact>
    Public Sub RemovingTheConnectionMeetsTheLicenceRefusalAndKeepsTheSettings()
        ' The licence server's part refuses Connection/Disconnect; the host's call swallows that.
        _host.RemoveMaxxConnection()

        ' The refused disconnect leaves both the activation flag and the stored licence as the
        ' constructor wrote them.
        Assert.True(DataAccess32.GetMaxxSettings().MaxxIsActivated)
        Assert.Equal(TestLicence, DataAccess32.GetLicense())
    End Sub
End Class
