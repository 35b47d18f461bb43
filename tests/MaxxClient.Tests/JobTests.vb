''' <summary>One test a job, through the business logic's own classes against the SharePoint and Web API stand-ins.</summary>
Public Class JobTests

    <Fact>
    Public Async Function SignInReadsSiteUserAndLibraries() As Task
        Dim api = NewSite()
        Dim client = SignIn(api, "bert@contoso.test")
        Assert.Equal(api.CurrentSettings.SharePointURL, client.Url)
        ' ServerUrl is only scheme and host, without the "/sites/t..." path NewSite puts into the
        ' site URL.
        Assert.Equal("https://contoso.sharepoint.test", client.ServerUrl)
        Assert.Equal("bert@contoso.test", client.CurrentUserPrincipalName)
        Assert.NotEqual(Guid.Empty, client.CurrentUserAadObjectId)
        ' The signed-in client and the Web API client must both list the library NewSite created.
        Assert.Contains(LibraryName, Await client.GetDocumentLibraryNamesAsync())
        Assert.Contains(LibraryName, Await api.GetDocumentLibraryNamesAsync())
    End Function

    <Fact>
    Public Async Function QueryWithTwoFiltersPages() As Task
        Dim api = NewSite()
        Dim library = Await OpenLibraryAsync(api, SignIn(api))
        For i = 1 To 3
            ' Three .txt files and one .pdf at "3 - Hoch", plus a .txt at "1 - Niedrig". Only the
            ' three Rechnung .txt files meet both filters.
            Await UploadAsync(library, $"Rechnung{i}.txt", "x", "3 - Hoch")
        Next
        Await UploadAsync(library, "Rechnung4.pdf", "x", "3 - Hoch")
        Await UploadAsync(library, "Angebot.txt", "x", "1 - Niedrig")
        library.DocumentQuery.Priority = "3 - Hoch"
        library.DocumentQuery.FileExtension = "txt"
        ' With a row limit of 2, the three hits split into pages of 2 and 1. The first query
        ' reports more pages, and the next page brings the total to 3 with none left.
        library.DocumentQuery.SetRowLimit(2)
        Await library.ExecuteQueryAsync()
        Assert.Equal(2, library.DocumentItems.Count)
        Assert.True(library.DocumentQuery.HasMorePages)
        Await library.ExecuteQueryNextPageAsync()
        ' Sorted by name so the check does not depend on the order the server returns.
        Assert.Equal({"Rechnung1.txt", "Rechnung2.txt", "Rechnung3.txt"}, library.DocumentItems.Select(Function(d) d.Name).OrderBy(Function(n) n))
        Assert.False(library.DocumentQuery.HasMorePages)
    End Function

    <Fact>
    Public Async Function UploadedDocumentReadsBack() As Task
        Dim api = NewSite()
        Dim client = SignIn(api)
        Dim library = Await OpenLibraryAsync(api, client)
        Dim uploaded = Await UploadAsync(library, "Brief.txt", "Sehr geehrte Damen und Herren")
        ' Saving is expected to fill UniqueId on the uploaded object, and the download by UniqueId
        ' below relies on it.
        Assert.NotEqual(Guid.Empty, uploaded.UniqueId)
        Await library.ExecuteQueryAsync()
        Dim document = library.DocumentItems.Single()
        ' The content is read back two ways: through the item a query returned, and by UniqueId
        ' straight into a stream without any query.
        Assert.Equal("Sehr geehrte Damen und Herren", Encoding.UTF8.GetString((Await document.GetBytesAsync()).ToArray()))
        Dim stream As New IO.MemoryStream
        Await DocumentLibrary.DownloadDocumentByUniqueIdAsync(client, LibraryName, uploaded.UniqueId, stream)
        Assert.Equal("Sehr geehrte Damen und Herren", Encoding.UTF8.GetString(stream.ToArray()))
    End Function

    <Fact>
    Public Async Function StoredTextDocumentConvertsToPdf() As Task
        Dim api = NewSite()
        Dim document = Await UploadAsync(Await OpenLibraryAsync(api, SignIn(api)), "Notiz.txt", "Zeile 1" & vbLf & "Zeile (2)")
        Assert.True(Await api.GetDocumentConversionAvailable(".txt", "pdf"))
        ' The stored .txt converted by its UniqueId and the same text converted from bytes must
        ' yield the same PDF, compared as text decoded with code page 1252.
        Dim pdf = Encoding.GetEncoding(1252).GetString(Await api.GetDocumentContent(".txt", document.UniqueId, "pdf"))
        Assert.StartsWith("%PDF-1.4", pdf)
        Assert.Equal(pdf, Encoding.GetEncoding(1252).GetString(Await api.ConvertDocumentContent(".txt", Encoding.UTF8.GetBytes("Zeile 1" & vbLf & "Zeile (2)"), "pdf")))
    End Function

    <Fact>
    Public Async Function EditAfterAnotherUsersChangeIsAVersionConflict() As Task
        Dim api = NewSite()
        Dim mine = Await OpenLibraryAsync(api, SignIn(api))
        Await UploadAsync(mine, "Vertrag.txt", "v1")
        ' A second user opens the same site with a library object of their own.
        Dim theirs = Await OpenLibraryAsync(api, SignIn(api, "carl@contoso.test"))
        Await mine.ExecuteQueryAsync()
        ' Both read the document before the other user saves a comment, so the item in "mine" then
        ' holds an outdated version.
        Await theirs.ExecuteQueryAsync()
        theirs.DocumentItems.Single().Comment = "geprüft"
        Await theirs.DocumentItems.Single().ExecuteUpdateAsync()
        Dim document = mine.DocumentItems.Single()
        ' Before any local edit, GetChangeStateAsync reports Modified because the server copy has
        ' changed since the query.
        Assert.Equal(DocumentItemChangeState.Modified, Await document.GetChangeStateAsync())
        document.Comment = "meins"
        ' Saving over the newer version must fail with SharePoint's version conflict. After the
        ' requery the other user's "geprüft" is stored, and "meins" was never written.
        Dim conflict = Await Assert.ThrowsAsync(Of SP.ServerException)(Function() document.ExecuteUpdateAsync())
        Assert.Equal("Microsoft.SharePoint.Client.VersionConflictException", conflict.ServerErrorTypeName)
        Await mine.ExecuteQueryAsync()
        Assert.Equal("geprüft", mine.DocumentItems.Single().Comment)
    End Function

    <Fact>
    Public Async Function DeletedDocumentIsGone() As Task
        Dim api = NewSite()
        Dim library = Await OpenLibraryAsync(api, SignIn(api))
        Await UploadAsync(library, "Alt.txt", "x")
        Await UploadAsync(library, "Neu.txt", "x")
        Await library.ExecuteQueryAsync()
        Dim old = library.DocumentItems.Single(Function(d) d.Name = "Alt.txt")
        Await library.DeleteDocumentAsync(old)
        ' The removed item object still exists locally with the change state Deleted, and the next
        ' query no longer lists it.
        Assert.Equal(DocumentItemChangeState.Deleted, Await old.GetChangeStateAsync())
        Await library.ExecuteQueryAsync()
        Assert.Equal({"Neu.txt"}, library.DocumentItems.Select(Function(d) d.Name))
    End Function

    <Fact>
    Public Async Function KeywordsAreStoredAndRead() As Task
        Dim api = NewSite()
        Await api.StoreKeywords(New StoreKeywordsRequestData With {.NewKeywords = {"Rechnung", "Mahnung"}})
        Dim stored = (Await api.GetKeywords()).ToList()
        ' Stored as Rechnung, Mahnung but read back as Mahnung, Rechnung, so stored(0) is Mahnung
        ' and stored(1) is Rechnung below.
        Assert.Equal({"Mahnung", "Rechnung"}, stored.Select(Function(k) k.Name))
        ' One request renames Rechnung by its TermGuid to Eingangsrechnung and deletes Mahnung by
        ' its TermGuid, leaving a single keyword.
        Await api.StoreKeywords(New StoreKeywordsRequestData With {
            .ModifiedKeywords = {New Keyword With {.TermGuid = stored(1).TermGuid, .Name = "Eingangsrechnung"}},
            .DeleteKeywords = {stored(0).TermGuid}})
        Assert.Equal({"Eingangsrechnung"}, (Await api.GetKeywords()).Select(Function(k) k.Name))
    End Function

    <Fact>
    Public Async Function MasterDataSyncFillsTheHiddenLists() As Task
        Dim api = NewSite()
        Await api.UpdateKontaktInfoAsync(New KontaktInfo With {.Title = "Huber GmbH", .WorxxKontaktId = 7})
        ' Same WorxxKontaktId 7 with a new title and FaktAdressenId 12. Finding the new title by
        ' Fakt id 12 alone shows the second call updated the first entry.
        Await api.UpdateKontaktInfoAsync(New KontaktInfo With {.Title = "Huber & Söhne GmbH", .WorxxKontaktId = 7, .FaktAdressenId = 12})
        Await api.UpdateProduktInfoAsync(New ProduktInfo With {.Title = "Schraube", .FaktArtikelId = 3})
        Await api.UpdateBelegkreisInfosAsync({New BelegkreisInfo With {.BelegkreisId = 1, .Title = "Ausgang", .Kuerzel = "AR", .OrderNumber = 1}})
        Await api.UpdateBelegInfoAsync(New BelegInfo With {.Title = "AR 2024/1", .WorxxBelegId = 100, .WorxxBelegkreisId = 1, .WorxxBelegartId = 2, .WorxxBuchungsJahr = 2024, .WorxxBuchungsMonat = 3})
        Assert.Equal("Huber & Söhne GmbH", (Await api.GetKontaktInfoAsync(Nothing, 12)).Title)
        Assert.Equal(2, Await api.GetCountSyncLogItemsAsync())

        Dim client = SignIn(api)
        Dim kontakte = Await KontaktLibrary.CreateKontaktLibraryAsync(client)
        ' Read through the client's list classes: the contact found by Fakt id 12 still carries
        ' worxxKontaktId 7 from the first update.
        Assert.Equal(7, (Await kontakte.GetListItemAsync(Nothing, 12)).GetValue(Of Integer?)("worxxKontaktId"))
        Dim produkte = Await ProduktLibrary.CreateProduktLibraryAsync(client)
        Assert.Equal("Schraube", (Await produkte.GetListItemAsync(Nothing, 3)).Title)
        Dim belege = Await BelegLibrary.CreateBelegLibraryAsync(client)
        ' The Beleg is found by its Worxx id 100, and ToBelegInfo maps it back with month 3
        ' intact.
        Assert.Equal(3, BelegLibrary.ToBelegInfo(Await belege.GetListItemAsync(100)).WorxxBuchungsMonat)
        Dim library = Await OpenLibraryAsync(api, client)
        ' The Belegkreis stored through the Web API shows up among the query's choice items, which
        ' OpenLibraryAsync loads.
        Assert.Equal({"Ausgang"}, library.DocumentQuery.BelegkreisChoiceItems)
        Dim kontakt = Await kontakte.GetListItemAsync(7, Nothing)
        Dim document = library.CreateDocument("Auftrag.txt", Encoding.UTF8.GetBytes("x"), False)
        document.AddKontakt(kontakt)
        Await document.ExecuteUpdateAsync()
        ' Sonstiges.txt gets no contact, so filtering the query by KontaktItem must return only
        ' Auftrag.txt, the document linked to contact 7.
        Await UploadAsync(library, "Sonstiges.txt", "x")
        Assert.True(Await api.GetKontaktDocumentsExistsAsync(7, Nothing))
        library.DocumentQuery.KontaktItem = kontakt
        Await library.ExecuteQueryAsync()
        Assert.Equal({"Auftrag.txt"}, library.DocumentItems.Select(Function(d) d.Name))

        ' Afterwards no contact info is found by Worxx id 7, so this call with both ids removed
        ' the entry.
        Await api.UpdateOrDeleteKontaktInfoAsync(7, 12)
        Assert.Null(Await api.GetKontaktInfoAsync(7, Nothing))
    End Function

End Class
