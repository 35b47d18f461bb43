''' <summary>
''' Adding documents through the properties view model (DocumentPropertiesViewModel), as the
''' list creates it.
''' </summary>
Public Class PropertiesTests

    ''' <summary>
    ''' Builds a new folder under the temp path, named with a fresh GUID, so no two calls share a
    ''' folder. It then fills the folder with count small text files. With count 0 the loop body
    ''' never runs and the folder stays empty; the size test uses such a folder to hold its one
    ''' large file.
    ''' </summary>
    Private Shared Function NewFolder(count As Integer) As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "maxx-upload-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        For i = 1 To count
            IO.File.WriteAllText(IO.Path.Combine(folder, $"Datei {i}.txt"), $"Inhalt {i}")
        Next
        Return folder
    End Function

    <Fact>
    Public Async Function Upload_TakesAtMostFiftyFiles_EachAtMost500MB() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Grenzen")
        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' Only the folder path is passed, yet MultipleFiles is set, so the view model takes in
            ' the files the folder contains. Fifty files is accepted without an error.
            Using properties = Await list.CreateDocumentPropertiesViewModelAsync({NewFolder(50)})
                Assert.True(properties.MultipleFiles)
            End Using

            ' Fifty-one files, one more than the fifty accepted above, must make the factory
            ' throw. The check matches the German text of the exception message.
            Dim tooMany = Await Assert.ThrowsAsync(Of MIVETIAException)(Function() list.CreateDocumentPropertiesViewModelAsync({NewFolder(51)}))
            Assert.Contains("maximal 50 Dateien", tooMany.Message)

            Dim big = IO.Path.Combine(NewFolder(0), "gross.bin")
            Using stream = IO.File.Create(big)
                ' Sets the length to 500 × 1024 × 1024 + 1 = 524,288,001 bytes, one byte over the
                ' limit, without writing any data. The Using closes the file before the factory
                ' reads it.
                stream.SetLength(500L * 1024 * 1024 + 1)
            End Using
            Dim tooBig = Await Assert.ThrowsAsync(Of MIVETIAException)(Function() list.CreateDocumentPropertiesViewModelAsync({big}))
            Assert.Contains("500 MB", tooBig.Message)
        End Using
    End Function

    <Fact>
    Public Async Function Email_GetsTheKontaktOfItsSenderAddress_AndIsListedUnderIt() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Mails")
        ' The contact is stored under the sender address in the data service's map.
        ' GetKontaktInfoByEmailAddressAsync later finds it there.
        Dim kunde As New KontaktInfo With {.Title = "Kunde Mail GmbH", .FaktAdressenId = 815}
        data.Addresses("kunde@example.com") = kunde
        Dim changed As DocumentsChangedEventArgs = Nothing
        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' The handler keeps only the most recent event args, so the check after Save sees the
            ' last change raised.
            AddHandler list.DocumentsChanged, Sub(sender, e) changed = e
            ' Sent from the user's own mailbox, so its one recipient is the contact.
            Dim item As New EmailDataItem("Bestellung 42.msg", New IO.MemoryStream(MaxxSite.NewMessage("kunde@example.com", "Bestellung 42")), True)
            Assert.Equal("kunde@example.com", item.EmailAddress)

            Using properties = Await list.CreateDocumentPropertiesViewModelAsync({item})
                ' The contact is looked up asynchronously after the view model exists. The test
                ' polls until exactly one contact reference is present, so Save does not race that
                ' lookup.
                Await MaxxSite.WaitUntilAsync(Function() properties.CurrentDocument IsNot Nothing AndAlso properties.CurrentDocument.KontaktReferenceValues.Count = 1)
                ' A target folder is set before Save. Single requires the new library to hold
                ' exactly one folder item.
                properties.CurrentDocument.FolderItem = list.DocumentLibrary.FolderItems.Single()
                Dim result = Await properties.Save()
                Assert.True(result.Completed)
            End Using
            Assert.Equal(DocumentsChangedAction.Added, changed.Action)
        End Using

        ' The list is reopened with the contact as current. Finding exactly the saved message
        ' there shows it was stored under that contact.
        data.CurrentKontakt = kunde
        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            Assert.Equal("Bestellung 42.msg", list.CollectionView.Single().Name)
        End Using
    End Function

    <Fact>
    Public Async Function DroppedAttachments_AFailedOneIsListedByItsName() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Anhaenge")
        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' The second attachment came in a medium the drop does not read, so it has no content.
            Dim items = {New EmailDataItem("Angebot.txt", New IO.MemoryStream(Text.Encoding.UTF8.GetBytes("Angebot")), False), New EmailDataItem("Preisliste.pdf", Nothing, False)}
            Using properties = Await list.CreateDocumentPropertiesViewModelAsync(items)
                Await MaxxSite.WaitUntilAsync(Function() properties.CurrentDocument IsNot Nothing)
                properties.CurrentDocument.FolderItem = list.DocumentLibrary.FolderItems.Single()
                ' AllDocuments makes one Save handle both dropped items. The item without content
                ' is then reported in result.Infos.
                properties.PropertiesOption = PropertiesOption.AllDocuments
                Dim result = Await properties.Save()
                ' Single requires that exactly one item failed, and that it is the attachment with
                ' no stream.
                Assert.Equal("Preisliste.pdf", result.Infos.Single().DocumentName)
            End Using
        End Using
    End Function
End Class
