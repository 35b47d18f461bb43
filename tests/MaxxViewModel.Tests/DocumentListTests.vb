''' <summary>
''' The document list (DocumentListViewModel) over the SharePoint and Web API stand-ins.
''' </summary>
Public Class DocumentListTests

    ''' <summary>
    ''' Keeps the view's order; callers sort where order does not matter.
    ''' </summary>
    Private Shared Function Names(list As DocumentListViewModel) As List(Of String)
        Return list.CollectionView.Select(Function(d) d.Name).ToList()
    End Function

    <Fact>
    Public Async Function Query_ShowsFiftyDocumentsAPage_AndTheNextPageWhenTheLastRowIsShown() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Seiten")
        Using seed = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' The zero-padded numbers give 55 distinct names, so a page repeated by mistake would
            ' show up in the Distinct check.
            For i = 1 To 55
                Await MaxxSite.UploadAsync(seed.DocumentLibrary, $"Dokument {i:00}.txt")
            Next
        End Using

        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            Assert.True(list.InitializeCompleted)
            ' The first query loads one page of 50; the remaining 5 wait.
            Assert.Equal(50, list.CollectionView.Count())
            Assert.True(list.HasMorePages)

            ' Row 49 is the last of the zero-based first page. Reporting it loaded starts the next
            ' page in the background, hence the wait.
            list.ItemLoaded(49)
            Await MaxxSite.WaitUntilAsync(Function() list.CollectionView.Count() = 55)

            ' 55 distinct names means the second page added only the 5 new documents.
            Assert.Equal(55, Names(list).Distinct().Count())
            Assert.False(list.HasMorePages)
        End Using
    End Function

    <Fact>
    Public Async Function Selection_IsDownloaded_AndDeletedOnlyWhenConfirmed() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Auswahl")
        ' The confirmation question will be answered "no" until the test changes Answer.
        Dim messages As New TestMessageService With {.Answer = False}
        Using list = Await MaxxSite.OpenListAsync(data, messages)
            For Each name In {"a.txt", "b.txt", "c.txt"}
                Await MaxxSite.UploadAsync(list.DocumentLibrary, name)
            Next
            Await list.ExecuteQueryAsync()
            Dim first = list.CollectionView.First(Function(d) d.Name = "a.txt")
            Dim second = list.CollectionView.First(Function(d) d.Name = "b.txt")
            list.AddSelectedDocument(first)
            list.AddSelectedDocument(second)
            ' Adding the same document again does not duplicate it.
            list.AddSelectedDocument(first)
            Assert.Equal(2, list.SelectedDocuments.Count)
            ' With two documents selected, there is no single selected document.
            Assert.Null(list.SelectedDocument)
            ' The message service returns this new empty folder when asked for a download target.
            messages.Folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "maxx-download-" & Guid.NewGuid().ToString("N"))).FullName
            Await list.DownloadSelectedDocumentsAsync()
            ' UploadAsync stores each name as the file's content, so the content identifies the
            ' file.
            Assert.Equal("b.txt", IO.File.ReadAllText(IO.Path.Combine(messages.Folder, "b.txt")))
            Assert.Equal(2, IO.Directory.GetFiles(messages.Folder).Length)

            Await list.DeleteSelectedDocumentsAsync()
            ' The question names how many documents are selected; with "no" as the answer, nothing
            ' is deleted.
            Assert.Contains("2 ausgewählten", messages.Questions.Single())
            Assert.Equal(3, list.CollectionView.Count())

            list.RemoveSelectedDocument(second)
            ' When one document remains selected, it becomes SelectedDocument.
            Assert.Same(first, list.SelectedDocument)
            messages.Answer = True
            Dim changed As DocumentsChangedEventArgs = Nothing
            AddHandler list.DocumentsChanged, Sub(sender, e) changed = e
            Await list.DeleteSelectedDocumentsAsync()

            ' The event reports only the deleted document, and the selection is emptied
            ' afterwards.
            Assert.Equal(DocumentsChangedAction.Deleted, changed.Action)
            Assert.Same(first, changed.DocumentItems.Single())
            Assert.Empty(list.SelectedDocuments)
            Await list.ExecuteQueryAsync()
            Assert.Equal({"b.txt", "c.txt"}, Names(list).OrderBy(Function(n) n))
        End Using
    End Function

    <Fact>
    Public Async Function Kontakt_OfTheHostFiltersTheList() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Kontakte")
        Dim kunde As New KontaktInfo With {.Title = "Kunde GmbH", .FaktAdressenId = 4711}
        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' Creates the contact entry, or returns the one already there, so the document can
            ' refer to it.
            Dim kontaktItem = Await list.KontaktLibrary.GetOrCreateListItemAsync(kunde)
            Await MaxxSite.UploadAsync(list.DocumentLibrary, "kunde.txt", Sub(d) d.AddKontakt(kontaktItem))
            Await MaxxSite.UploadAsync(list.DocumentLibrary, "andere.txt")
        End Using

        ' Setting the host's current contact before opening makes the list show only documents
        ' that refer to that contact.
        data.CurrentKontakt = kunde
        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            Assert.Equal({"kunde.txt"}, Names(list))
            Assert.Equal(kunde.Title, list.CurrentKontaktListItem.Title)
        End Using
    End Function
End Class
