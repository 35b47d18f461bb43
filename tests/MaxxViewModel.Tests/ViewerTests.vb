''' <summary>
''' The preview (DocumentViewManager) of the documents of a list.
''' </summary>
Public Class ViewerTests

    ''' <summary>
    ''' Shows the one document with the given name, then waits until loading ends and returns the
    ''' viewer content. Single throws if the name is missing or appears twice. Each call replaces
    ''' the content shown by the previous call.
    ''' </summary>
    Private Shared Async Function ShowAsync(viewer As DocumentViewManager, list As DocumentListViewModel, name As String) As Task(Of DocumentContentViewModelBase)
        viewer.ShowDocument(list.CollectionView.Single(Function(d) d.Name = name))
        ' The viewer loads asynchronously, so Content is read only after IsLoading turns False.
        Await MaxxSite.WaitUntilAsync(Function() Not viewer.IsLoading)
        Return viewer.Content
    End Function

    <Fact>
    Public Async Function Viewer_PicksTheViewerByFileType_AndShowsWhyATypeCannotBeShown() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Vorschau")
        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            Await MaxxSite.UploadAsync(list.DocumentLibrary, "Notiz.TXT")
            Await MaxxSite.UploadAsync(list.DocumentLibrary, "Plan.pdf", content:=Text.Encoding.ASCII.GetBytes("%PDF-1.4 Plan"))
            Await MaxxSite.UploadAsync(list.DocumentLibrary, "Anfrage.msg", content:=MaxxSite.NewMessage("kunde@example.com", "Anfrage"))
            Await MaxxSite.UploadAsync(list.DocumentLibrary, "Brief.docx")
            Await list.ExecuteQueryAsync()
            Dim viewer As New DocumentViewManager(list.WebApiClient, False)

            ' The upper-case extension still selects the text viewer. The expected text is the
            ' file name itself, because no content was passed when this file was uploaded.
            Assert.Equal("Notiz.TXT", DirectCast(Await ShowAsync(viewer, list, "Notiz.TXT"), TextViewModel).Text)
            Assert.NotNull(DirectCast(Await ShowAsync(viewer, list, "Plan.pdf"), PdfViewModel).PdfDocument)
            Dim mail = DirectCast(Await ShowAsync(viewer, list, "Anfrage.msg"), DocumentViewer.ViewModel.EmailViewModel)
            Assert.Contains("Bitte liefern.", IO.File.ReadAllText(DirectCast(mail.SingleMailItem.Content, WebViewModel).HtmlFile))
            ' No viewer handles this file type, so the content is an ExceptionViewModel whose
            ' information is visible to explain why.
            Dim failure = DirectCast(Await ShowAsync(viewer, list, "Brief.docx"), ExceptionViewModel)
            Assert.True(failure.InformationIsVisible)

            ' Clear leaves the viewer empty, so Content becomes Nothing.
            viewer.Clear()
            Assert.Null(viewer.Content)
        End Using
    End Function
End Class
