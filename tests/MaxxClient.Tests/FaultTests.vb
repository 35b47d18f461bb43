''' <summary>The error conventions between client and Web API, and the mended faults on the jobs' paths.</summary>
Public Class FaultTests

    <Fact>
    Public Async Function ServerErrorsAndRefusedLicenceBecomeMIVETIAExceptions() As Task
        Dim api = NewSite()
        ' A second client for the same site URL, but naming a library "Fehlt" that NewSite never
        ' set up, so the lookup below targets a list that does not exist.
        Dim other As New WebApiClient(New ConfigurationSettings With {.SharePointURL = api.CurrentSettings.SharePointURL, .DocumentLibraryName = "Fehlt"}, ProgramKey.Fakt, Guid.NewGuid())
        Dim missing = Await Assert.ThrowsAsync(Of MIVETIAException)(Function() other.GetKontaktDocumentsExistsAsync(1, Nothing))
        ' The exception's message is expected to be the server's text, naming the missing list and
        ' the site URL.
        Assert.Equal($"List 'Fehlt' does not exist at site with URL '{api.CurrentSettings.SharePointURL}'.", missing.Message)
        ' The key "ABCD-1234" is expected to be refused. The licence lookup and the connection
        ' registration must both surface as MIVETIAException.
        Assert.Equal("Die Lizenz ist ungültig.", (Await Assert.ThrowsAsync(Of MIVETIAException)(Function() api.GetLicenseInfoAsync("ABCD-1234"))).Message)
        Await Assert.ThrowsAsync(Of MIVETIAException)(Function() api.RegisterConnectionAsync(api.CurrentSettings.SharePointURL, "ABCD-1234"))
    End Function

    <Fact>
    Public Async Function FullTextPagingKeepsTheLastHit() As Task
        Dim api = NewSite()
        Dim library = Await OpenLibraryAsync(api, SignIn(api))
        ' Creates 51 documents containing "Zahlung" plus one that does not. That is one more than
        ' the 50 the first page is asserted to hold, so the second page carries exactly one hit.
        For i = 1 To 51
            Await UploadAsync(library, $"Mahnung{i}.txt", $"Zahlung {i} offen")
        Next
        Await UploadAsync(library, "Angebot.txt", "kein Treffer")
        library.DocumentQuery.Content = "Zahlung"
        Await library.ExecuteQueryAsync()
        Assert.Equal(50, library.DocumentItems.Count)
        Assert.True(library.DocumentQuery.HasMorePages)
        Await library.ExecuteQueryNextPageAsync()
        ' All 51 distinct names are present after the next page, so the second page is added to
        ' DocumentItems rather than replacing the first.
        Assert.Equal(51, library.DocumentItems.Select(Function(d) d.Name).Distinct().Count())
        Assert.False(library.DocumentQuery.HasMorePages)
    End Function

    <Fact>
    Public Async Function LookupByUnknownWorxxIdFallsBackToTheFaktId() As Task
        Dim client = SignIn(NewSite())
        Dim kontakte = Await KontaktLibrary.CreateKontaktLibraryAsync(client)
        Dim kontakt = Await kontakte.AddListItemAsync(New KontaktInfo With {.Title = "Maier", .FaktAdressenId = 5})
        ' The lookup carries WorxxKontaktId 99, which no item has. The same Id back means the item
        ' was found by FaktAdressenId 5 and none was created; the product lookup below checks the
        ' same with FaktArtikelId 8.
        Assert.Equal(kontakt.Id, (Await kontakte.GetOrCreateListItemAsync(New KontaktInfo With {.Title = "Maier", .WorxxKontaktId = 99, .FaktAdressenId = 5})).Id)
        Dim produkte = Await ProduktLibrary.CreateProduktLibraryAsync(client)
        Dim produkt = Await produkte.AddListItemAsync(New ProduktInfo With {.Title = "Mutter", .FaktArtikelId = 8})
        Assert.Equal(produkt.Id, (Await produkte.GetOrCreateListItemAsync(New ProduktInfo With {.Title = "Mutter", .WorxxProduktId = 99, .FaktArtikelId = 8})).Id)
    End Function

    <Fact>
    Public Async Function QueryValidationRejectsAnInvertedPeriodAndAnEmptyInbox() As Task
        Dim api = NewSite()
        Dim query = (Await OpenLibraryAsync(api, SignIn(api))).CreateQuery()
        query.CreatedFrom = Date.Today
        ' CreatedTo one day before CreatedFrom must be refused with "Zeitraum ungültig.".
        query.CreatedTo = Date.Today.AddDays(-1)
        Assert.Equal("Zeitraum ungültig.", Assert.Throws(Of ValidationException)(Sub() query.ValidateObject()).Message)
        ' With CreatedTo cleared the period has no end, and that passes validation.
        query.CreatedTo = Nothing
        query.ValidateObject()
        ' After SetMaxxBoxxParameterValues with a default MaxxBoxxSetting, the query that just
        ' passed is rejected.
        query.SetMaxxBoxxParameterValues(New Boxx.MaxxBoxxSetting)
        Assert.Throws(Of ValidationException)(Sub() query.ValidateObject())
    End Function

    <Fact>
    Public Async Function RenameInTheLibraryRootSavesNameAndFields() As Task
        Dim api = NewSite()
        Dim library = Await OpenLibraryAsync(api, SignIn(api))
        Await UploadAsync(library, "Scan.txt", "x")
        Await library.ExecuteQueryAsync()
        Dim document = library.DocumentItems.Single()
        ' Name and Comment are changed together and saved with one ExecuteUpdateAsync. The fresh
        ' query must read both back from the server.
        document.Name = "Rechnung.txt"
        document.Comment = "umbenannt"
        Await document.ExecuteUpdateAsync()
        Await library.ExecuteQueryAsync()
        Assert.Equal("Rechnung.txt", library.DocumentItems.Single().Name)
        Assert.Equal("umbenannt", library.DocumentItems.Single().Comment)
    End Function

    <Fact>
    Public Async Function ClearTempDataClearsEveryProgramsFolder() As Task
        ' The folder ClearTempData is expected to remove for MaxxFiBu; the "doc" subfolder makes
        ' it non-empty.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "rzamaxx", "maxxfibu")
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "doc"))
        DocumentCache.ClearTempData(ProgramKey.MaxxFiBu)
        ' Polls up to 100 times at 20 ms, about two seconds, because the folder may disappear only
        ' after ClearTempData has returned.
        For i = 1 To 100
            If Not IO.Directory.Exists(folder) Then Exit For
            Await Task.Delay(20)
        Next
        Assert.False(IO.Directory.Exists(folder))
    End Function

    <Fact>
    Public Async Function SiteUpgradeCheckIsAnsweredFromTheCache() As Task
        Dim api = NewSite()
        Dim first = Await Caching.Cache.GetSiteUpgradeInfoAsync(api)
        Assert.Equal(LibraryName, first.DocumentLibraryName)
        ' Assert.Same requires the very same object on the second call, not an equal one, so the
        ' answer must come from the cache.
        Assert.Same(first, Await Caching.Cache.GetSiteUpgradeInfoAsync(api))
    End Function

    <Fact>
    Public Async Function CachedPermissionsBelongToTheirSite() As Task
        Dim empty = NewSite()
        Dim api = NewSite()
        Dim folder = (Await OpenLibraryAsync(api, SignIn(api))).CreateFolder()
        folder.Name = "2024"
        Await folder.ExecuteUpdateAsync()
        ' The same user and folder Id are asked against two sites. The empty site must answer
        ' False both before and after the other site has answered True, so a cached answer must
        ' not cross sites.
        Assert.False(Await Caching.Cache.GetUserPermissionAsync(empty, "anna@contoso.test", folder.Id))
        Assert.True(Await Caching.Cache.GetUserPermissionAsync(api, "anna@contoso.test", folder.Id))
        Assert.False(Await Caching.Cache.GetUserPermissionAsync(empty, "anna@contoso.test", folder.Id))
    End Function

    <Fact>
    Public Async Function EmptyDateIsStoredAsNoDate() As Task
        Dim api = NewSite()
        Dim document = (Await OpenLibraryAsync(api, SignIn(api))).CreateDocument("Brief.txt", Encoding.UTF8.GetBytes("x"), False)
        document.DocumentDate = Date.Today
        ' Writing Date.MinValue into the field "DokumentenDatum" clears DocumentDate, which was
        ' set to today just before.
        document.SetValue("DokumentenDatum", Date.MinValue)
        Assert.Null(document.DocumentDate)
    End Function

    <Fact>
    Public Async Function ReferenceToAnEmptyCustomFieldHasNoText() As Task
        Dim produkt = Await (Await ProduktLibrary.CreateProduktLibraryAsync(SignIn(NewSite()))).AddListItemAsync(New ProduktInfo With {.Title = "Mutter", .FaktArtikelId = 8})
        ' The product was added without worxxProduktId, so a reference built on that custom field
        ' must carry an empty string as Value, not Nothing.
        Assert.Equal("", produkt.ToReferenceValue(New List.FieldDefinition With {.ForeignListCustomField = "worxxProduktId"}).Value)
    End Function

    <Fact>
    Public Async Function QueryValuesWithAmpersandAndHashReachTheServer() As Task
        ' The library name contains "&", "#" and spaces, characters that are special in URLs. Each
        ' call below must still reach this library.
        Dim api = NewSite("Akten & Belege #1")
        Dim client = SignIn(api)
        Dim library = Await DocumentLibrary.CreateDocumentLibraryAsync(New DocumentLibraryDefinition(client, "Akten & Belege #1"))
        Dim folder = library.CreateFolder()
        folder.Name = "2024"
        Await folder.ExecuteUpdateAsync()
        Assert.Equal({"2024"}, Await api.GetDocumentLibraryRootFolderNamesAsync())
        ' GetUserPermissionsAsync returns a lookup keyed by folder Id, and the new folder must map
        ' to True.
        Assert.True((Await api.GetUserPermissionsAsync("anna@contoso.test"))(folder.Id))
        Assert.False(Await api.GetKontaktDocumentsExistsAsync(1, Nothing))
    End Function

End Class
