<Assembly: Runtime.CompilerServices.InternalsVisibleTo("MaxxViewModel.Tests")>

Namespace ViewModel
    ''' <summary>
    ''' The document list of a host program: it signs in to SharePoint with the data service's
    ''' settings, opens the document library and the Kontakt, Produkt and Beleg lists, runs the
    ''' queries (50 documents a page, further pages through IAutoPaging), keeps the selection, and
    ''' opens, downloads, deletes and edits the selected documents.
    ''' </summary>
    Public Class DocumentListViewModel
        Inherits ViewModelBase
        Implements IAutoPaging

        ''' <summary>
        ''' The signature takes no arguments. ExecuteQueryAsync invokes it only after an inbox query
        ''' found new documents and the box's notification is on.
        ''' </summary>
        Public Delegate Sub ShowNewDocuments()

        ''' <summary>Raised after documents were added, modified or deleted through this list.</summary>
        Public Event DocumentsChanged As EventHandler(Of DocumentsChangedEventArgs)

        ''' <summary>
        ''' The constructor only stores the services and wraps the selection, with no I/O. The
        ''' read-only wrapper passes on the private collection's changes to bindings but gives
        ''' callers no way to edit it. It is Protected, and the generic subclass's factories start
        ''' initialization right after building an instance.
        ''' </summary>
        Protected Sub New(messageService As IMessageService, dataService As IDocumentListDataService, webApiClient As IWebApiClient)
            _MessageService = messageService
            _DataService = dataService
            _WebApiClient = webApiClient
            _SelectedDocuments = New ReadOnlyObservableCollection(Of DocumentItem)(_selectedDocumentsCollection)
        End Sub

#Region "Services"
        Private ReadOnly _MessageService As IMessageService
        Public ReadOnly Property MessageService As IMessageService
            Get
                Return _MessageService
            End Get
        End Property

        Private ReadOnly _DataService As IDocumentListDataService
        Public ReadOnly Property DataService As IDocumentListDataService
            Get
                Return _DataService
            End Get
        End Property

        Private ReadOnly _WebApiClient As IWebApiClient
        Public ReadOnly Property WebApiClient As IWebApiClient
            Get
                Return _WebApiClient
            End Get
        End Property

        ''' <summary>
        ''' The client context stays Nothing until InitializeAsync assigns it. MaxxBoxx reads the
        ''' current user's id from it.
        ''' </summary>
        Private _ClientContext As ClientContext
        Public ReadOnly Property ClientContext As ClientContext
            Get
                Return _ClientContext
            End Get
        End Property
#End Region

#Region "Libraries"
        ''' <summary>
        ''' The library stays Nothing until InitializeAsync has prepared it. CollectionView and
        ''' HasMorePages check for that, while most other members use it directly and so need
        ''' initialization to have finished.
        ''' </summary>
        Private _DocumentLibrary As DocumentLibrary
        Public ReadOnly Property DocumentLibrary As DocumentLibrary
            Get
                Return _DocumentLibrary
            End Get
        End Property

        Private _KontaktLibrary As KontaktLibrary
        Public ReadOnly Property KontaktLibrary As KontaktLibrary
            Get
                Return _KontaktLibrary
            End Get
        End Property

        Private _ProduktLibrary As ProduktLibrary
        Public ReadOnly Property ProduktLibrary As ProduktLibrary
            Get
                Return _ProduktLibrary
            End Get
        End Property

        ''' <summary>The documents the grid shows.</summary>
        Public ReadOnly Property CollectionView As IEnumerable(Of DocumentItem)
            Get
                ' The null-conditional gives the grid Nothing before the library is open, instead
                ' of throwing.
                Return _DocumentLibrary?.DocumentItems
            End Get
        End Property

        ''' <summary>The host's current Kontakt, Produkt and Beleg, given to new documents.</summary>
        Public Property CurrentKontaktListItem As CustomListItem
        Public Property CurrentProduktListItem As CustomListItem
        Public Property CurrentBelegListItem As CustomListItem

        ''' <summary>
        ''' The box stays Nothing unless the data service opens the list as MaxxBoxx. Every inbox
        ''' step checks this together with the query type.
        ''' </summary>
        Private _Boxx As MaxxBoxx
        ''' <summary>The inbox, when the data service opens the list as MaxxBoxx.</summary>
        Public ReadOnly Property Boxx As MaxxBoxx
            Get
                Return _Boxx
            End Get
        End Property

        ''' <summary>Shows the host's notice of new inbox documents; Nothing turns it off.</summary>
        Public Property ShowNewDocumentsDelegate As ShowNewDocuments

        Private _initializeCompleted As Boolean = False
        Public ReadOnly Property InitializeCompleted As Boolean
            Get
                Return _initializeCompleted
            End Get
        End Property

        Private _countSyncLogItems As Integer = 0
        ''' <summary>The number of synchronisation problems the Web API reports.</summary>
        Public ReadOnly Property CountSyncLogItems As Integer
            Get
                Return _countSyncLogItems
            End Get
        End Property

        ''' <summary>
        ''' The counter is set through SetProperty, so bindings on CountSyncLogItems are notified.
        ''' </summary>
        Public Sub SetCountSyncLogItems(count As Integer)
            SetProperty(_countSyncLogItems, count, NameOf(CountSyncLogItems))
        End Sub
#End Region

#Region "Initialize"
        ''' <summary>
        ''' The initialization task starts out completed, so WaitInitializedAsync returns at once
        ''' when no start was made. Both start methods replace it with the running initialization,
        ''' and a faulted task stays stored.
        ''' </summary>
        Private _initializeTask As Task = Task.CompletedTask

        ''' <summary>
        ''' Signs in with the data service's settings (unless a signed-in client is given), opens
        ''' the lists, sets the host's Kontakt, Produkt, Beleg or the inbox as the query, and runs it.
        ''' </summary>
        Protected Async Function InitializeAsync(client As ClientContext) As Task
            ' The busy state is set before the first await, and the Finally block clears it again
            ' even when a step fails.
            IsBusy = True
            BusyText = "Bitte warten, die Verbindung zu SharePoint wird hergestellt."
            Try
                ' The data service is initialized first, because its settings, program key and
                ' current Kontakt, Produkt and Beleg are all read after it.
                Await DataService.InitializeAsync()
                Dim settings = DataService.Settings
                ' The Web API client gets the settings before the cache calls further down use it.
                WebApiClient.SetCurrentSettings(settings)
                DocumentCache.Initialize(DataService.ProgramKey)
                ' A new sign-in happens only when no client is passed in. The Friend factory
                ' passes one that has already signed in.
                If client Is Nothing Then client = Await MaxxClient.ClientContext.CreateClientContextAsync(settings.SharePointURL, settings.TenantName, settings.ApplicationID, New Uri(settings.RediretURL))
                _ClientContext = client
                BusyText = "Bitte warten, die Dokumente werden geladen."
                Dim library = Await Document.DocumentLibrary.CreateDocumentLibraryAsync(New DocumentLibraryDefinition(client, settings.DocumentLibraryName))
                ' Users, groups and keywords come through the cache from the Web API. They fill
                ' the library's choice items before any query runs.
                Dim users = UserCollection.CreateUserCollection(Await Caching.Cache.GetUserInfosAsync(WebApiClient), Await Caching.Cache.GetUserGroupInfosAsync(WebApiClient))
                Dim keywords = From k In Await Caching.Cache.GetKeywordsAsync(WebApiClient) Select New Taxonomy.KeywordItem(k.TermGuid, k.Name)
                Await library.InitializeChoiceItemsAsync(users, keywords.ToList())
                library.DocumentQuery.InitializeChoiceItemsBuchungsJahrMonat(DataService.GetMoeglicheWirtschaftsJahre(), DataService.GetWirtschaftsjahrBeginntMitMonat(),
                                                                              DataService.GetAktuellesBuchungsMonat(), DataService.GetAktuellesBuchungsJahr())
                ' The If turns a Nothing from the data service into an empty selection of filters.
                library.DocumentQuery.SetSelectedParameter(If(DataService.GetSelectedParameterPropertyNames(), {}))
                ' The handler is added before DocumentLibrary is published, which is why the
                ' handler uses a null-conditional. OnDisposing removes it again.
                AddHandler DataService.SelectedParameterChanged, AddressOf DataService_SelectedParameterChanged
                _KontaktLibrary = Await List.Kontakt.KontaktLibrary.CreateKontaktLibraryAsync(client)
                _ProduktLibrary = Await List.Produkt.ProduktLibrary.CreateProduktLibraryAsync(client)
                ' The library is published only after its choices and filters are set.
                ' CollectionView is derived from it, so its change is raised separately.
                SetProperty(_DocumentLibrary, library, NameOf(DocumentLibrary))
                OnPropertyChanged(NameOf(CollectionView))

                ' These calls need KontaktLibrary, ProduktLibrary and DocumentLibrary, so they
                ' come after those are set. They add filters without changing the query type.
                If DataService.CurrentKontakt IsNot Nothing Then Await SetQueryParameterKontaktAsync(DataService.CurrentKontakt)
                If DataService.CurrentProdukt IsNot Nothing Then Await SetQueryParameterProduktAsync(DataService.CurrentProdukt)
                ' The Beleg item is looked up by its Worxx id. It is added when there is no id or
                ' no item was found. The query is then narrowed to it with type BelegItemOnly.
                If DataService.CurrentBeleg IsNot Nothing Then
                    Dim belegLibrary = Await List.Beleg.BelegLibrary.CreateBelegLibraryAsync(client)
                    Dim beleg = DataService.CurrentBeleg
                    If beleg.WorxxBelegId.HasValue Then CurrentBelegListItem = Await belegLibrary.GetListItemAsync(beleg.WorxxBelegId.Value)
                    If CurrentBelegListItem Is Nothing Then CurrentBelegListItem = Await belegLibrary.AddListItemAsync(beleg)
                    library.DocumentQuery.BelegItem = CurrentBelegListItem
                    _CurrentQueryType = QueryType.BelegItemOnly
                End If
                ' The inbox is checked last, so it wins. For example, with a CurrentBeleg and
                ' IsMaxxBoxx both set, the type goes from BelegItemOnly to MaxxBoxx while the
                ' Beleg item stays on the query.
                If DataService.IsMaxxBoxx Then
                    ' The MaxxBoxx constructor reads the stored setting from
                    ' DataService.UserSettings, and ApplyToQuery then writes it into
                    ' DocumentLibrary's query, which is why both must already exist here.
                    SetProperty(_Boxx, New MaxxBoxx(Me), NameOf(Boxx))
                    Boxx.ApplyToQuery()
                    _CurrentQueryType = QueryType.MaxxBoxx
                End If

                ' ExecuteQueryAsync validates the query before anything else. Catching only
                ' ValidationException lets the start still complete with an empty list, while any
                ' other failure ends initialization with InitializeCompleted left False.
                Try
                    Await ExecuteQueryAsync(CurrentQueryType)
                Catch ex As ComponentModel.DataAnnotations.ValidationException
                    ' An inbox whose options are not set yet stays empty until they are.
                End Try
                SetCountSyncLogItems(Await WebApiClient.GetCountSyncLogItemsAsync())
                ' InitializeCompleted turns True only once every step above has succeeded.
                SetProperty(_initializeCompleted, True, NameOf(InitializeCompleted))
            Finally
                ResetBusyText()
                IsBusy = False
            End Try
        End Function

        ''' <summary>The host changed which filters the user chose.</summary>
        Private Sub DataService_SelectedParameterChanged(sender As Object, e As EventArgs)
            ' DocumentLibrary can still be Nothing here, since the handler is attached before the
            ' library is published.
            DocumentLibrary?.DocumentQuery.SetSelectedParameter(If(DataService.GetSelectedParameterPropertyNames(), {}))
        End Sub

        ''' <summary>Waits until the lists are open; a failed start throws again here.</summary>
        Private Function WaitInitializedAsync() As Task
            ' Awaiting the stored task rethrows the failure of a faulted start to each caller.
            Return _initializeTask
        End Function
#End Region

#Region "Query and paging"
        ''' <summary>
        ''' The query type stays Default unless initialization picks BelegItemOnly or MaxxBoxx, or a
        ''' caller passes another type.
        ''' </summary>
        Private _CurrentQueryType As QueryType = QueryType.Default
        ''' <summary>The type of the list's query, used again for each refresh.</summary>
        Public ReadOnly Property CurrentQueryType As QueryType
            Get
                Return _CurrentQueryType
            End Get
        End Property

        ''' <summary>
        ''' This overload refreshes the list with the type last used.
        ''' </summary>
        Public Function ExecuteQueryAsync() As Task
            Return ExecuteQueryAsync(CurrentQueryType)
        End Function

        ''' <summary>
        ''' Runs the query: the list then holds its first page and the selection is cleared. The
        ''' inbox also refreshes the read states and tells the host of new documents.
        ''' </summary>
        Public Async Function ExecuteQueryAsync(queryType As QueryType) As Task
            ' Validation runs before any state changes, so a query that fails it leaves the type,
            ' selection and list as they were.
            DocumentLibrary.DocumentQuery.ValidateObject()
            _CurrentQueryType = queryType
            ' The selection is cleared because the list is about to be replaced.
            ' RaiseSelectionChanged lets bindings drop the old document.
            _selectedDocumentsCollection.Clear()
            _currentDocument = Nothing
            RaiseSelectionChanged()
            ' The earlier busy state is kept, so a call from InitializeAsync, which is already
            ' busy, does not clear IsBusy before the start has finished.
            Dim wasBusy = IsBusy
            IsBusy = True
            Try
                Await DocumentLibrary.ExecuteQueryAsync(queryType)
                OnPropertyChanged(NameOf(HasMorePages))
                ' Read states are refreshed only for the inbox query, so other query types leave
                ' IsUnread as the library loaded it.
                If Boxx IsNot Nothing AndAlso queryType = QueryType.MaxxBoxx Then
                    Dim newDocuments = Await Boxx.RefreshReadStatesAsync()
                    ' The notice is shown only when RefreshReadStatesAsync returned new documents.
                    ' The delegate may be Nothing.
                    If newDocuments.Any() AndAlso Boxx.NotificationIsEnabled Then ShowNewDocumentsDelegate?.Invoke()
                End If
            Finally
                IsBusy = wasBusy
            End Try
        End Function

        Public ReadOnly Property HasMorePages As Boolean Implements IAutoPaging.HasMorePages
            Get
                Return _DocumentLibrary IsNot Nothing AndAlso _DocumentLibrary.DocumentQuery.HasMorePages
            End Get
        End Property

        ''' <summary>
        ''' The page task starts out completed, so the first request for a page runs.
        ''' </summary>
        Private _pageLoading As Task = Task.CompletedTask

        ''' <summary>Loads the next page once the grid shows the last loaded document.</summary>
        Public Sub ItemLoaded(itemIndex As Integer) Implements IAutoPaging.ItemLoaded
            ' For example, with 50 documents loaded, index 49 reaches 50 - 1 and asks for the next
            ' page, while index 48 does not.
            If HasMorePages AndAlso itemIndex >= CollectionView.Count() - 1 Then LoadNextPage()
        End Sub

        ''' <summary>
        ''' An Async Sub gives its caller no task, so failures are shown through the message service
        ''' here instead of being lost.
        ''' </summary>
        Public Async Sub LoadNextPage() Implements IAutoPaging.LoadNextPage
            Try
                Await LoadNextPageAsync()
            Catch ex As Exception
                MessageService.ShowException(ex)
            End Try
        End Sub

        ''' <summary>Appends the next page; a page already loading is not asked for twice.</summary>
        Public Function LoadNextPageAsync() As Task
            ' While a page is loading, each caller gets the same task. For example, two rows
            ' reporting the last index start only one request.
            If _pageLoading.IsCompleted AndAlso HasMorePages Then _pageLoading = LoadPageAsync()
            Return _pageLoading
        End Function

        Private Async Function LoadPageAsync() As Task
            ' The count taken before loading shows whether the page added any documents.
            Dim count = CollectionView.Count()
            Await DocumentLibrary.ExecuteQueryNextPageAsync()
            OnPropertyChanged(NameOf(HasMorePages))
            ' RefreshReadStatesAsync walks the whole loaded list, so it runs only when the page
            ' brought new documents.
            If Boxx IsNot Nothing AndAlso CurrentQueryType = QueryType.MaxxBoxx AndAlso CollectionView.Count() > count Then Await Boxx.RefreshReadStatesAsync()
        End Function

        ''' <summary>Looks up (or adds) the Kontakt list item and filters the query by it.</summary>
        Public Async Function SetQueryParameterKontaktAsync(kontaktInfo As KontaktInfo) As Task
            ' This only sets the filter and the current item; the caller runs the query. The
            ' Kontakt list item is created when it is missing.
            CurrentKontaktListItem = Await KontaktLibrary.GetOrCreateListItemAsync(kontaktInfo)
            DocumentLibrary.DocumentQuery.KontaktItem = CurrentKontaktListItem
        End Function

        Public Async Function SetQueryParameterProduktAsync(produktInfo As ProduktInfo) As Task
            CurrentProduktListItem = Await ProduktLibrary.GetOrCreateListItemAsync(produktInfo)
            DocumentLibrary.DocumentQuery.ProduktItem = CurrentProduktListItem
        End Function
#End Region

#Region "Selection"
        Private _SelectionMode As SelectionMode = SelectionMode.MultiDocument
        Public Property SelectionMode As SelectionMode
            Get
                Return _SelectionMode
            End Get
            Set(value As SelectionMode)
                SetProperty(_SelectionMode, value)
            End Set
        End Property

        Private ReadOnly _selectedDocumentsCollection As New ObservableCollection(Of DocumentItem)
        Private ReadOnly _SelectedDocuments As ReadOnlyObservableCollection(Of DocumentItem)
        ''' <summary>The documents selected in the grid, in the order they were selected.</summary>
        Public ReadOnly Property SelectedDocuments As ReadOnlyObservableCollection(Of DocumentItem)
            Get
                Return _SelectedDocuments
            End Get
        End Property

        Public Sub AddSelectedDocument(document As DocumentItem)
            ' Nothing and documents already present are ignored, so the collection holds each
            ' document at most once.
            If document Is Nothing OrElse _selectedDocumentsCollection.Contains(document) Then Return
            _selectedDocumentsCollection.Add(document)
            RaiseSelectionChanged()
        End Sub

        Public Sub RemoveSelectedDocument(document As DocumentItem)
            ' Selection change is raised only when the document was actually in the collection.
            If _selectedDocumentsCollection.Remove(document) Then RaiseSelectionChanged()
        End Sub

        Public ReadOnly Property HasOneSelectedDocument As Boolean
            Get
                Return _selectedDocumentsCollection.Count = 1
            End Get
        End Property

        Private _currentDocument As DocumentItem
        ''' <summary>
        ''' The cell is kept as Object and its Row.DataItem is read late-bound, so any object with
        ''' that shape is accepted.
        ''' </summary>
        Private _listCurrentCell As Object
        ''' <summary>The grid's current cell; in single selection its row is the selected document.</summary>
        Public Property ListCurrentCell As Object
            Get
                Return _listCurrentCell
            End Get
            Set(value As Object)
                _listCurrentCell = value
                ' A missing cell or row gives Nothing, and so does a DataItem that is not a
                ' DocumentItem, through TryCast.
                _currentDocument = If(value Is Nothing OrElse value.Row Is Nothing, Nothing, TryCast(value.Row.DataItem, DocumentItem))
                RaiseSelectionChanged()
            End Set
        End Property

        ''' <summary>In single selection the grid's current document, else the one selected document.</summary>
        Public ReadOnly Property SelectedDocument As DocumentItem
            Get
                ' In multiple selection, for example, two selected documents give Nothing.
                If SelectionMode = SelectionMode.Single Then Return _currentDocument
                Return If(HasOneSelectedDocument, _selectedDocumentsCollection(0), Nothing)
            End Get
        End Property

        ''' <summary>
        ''' The result is always a new list. Callers can therefore loop over it while the selection
        ''' changes, as DeleteSelectedDocumentsAsync does when it removes documents from the
        ''' selection.
        ''' </summary>
        Private Function GetSelectedDocuments() As List(Of DocumentItem)
            If SelectionMode = SelectionMode.Single Then
                Return If(_currentDocument Is Nothing, New List(Of DocumentItem), New List(Of DocumentItem) From {_currentDocument})
            End If
            Return _selectedDocumentsCollection.ToList()
        End Function

        Private Sub RaiseSelectionChanged()
            OnPropertyChanged(NameOf(SelectedDocument))
            OnPropertyChanged(NameOf(HasOneSelectedDocument))
        End Sub
#End Region

#Region "Documents"
        Public Function GetEditor(document As DocumentItem) As DocumentItemEditor
            Return document.GetEditor(New EditorDataProvider(DataService.GetAktuellesBuchungsMonat(), DataService.GetAktuellesBuchungsJahr(), DataService.GetMoeglicheBuchungsJahre()))
        End Function

        ''' <summary>Writes the selected documents to the temp folder and opens them with the system's viewer.</summary>
        Public Async Sub OpenSelectedDocument()
            Try
                For Each document As DocumentItem In GetSelectedDocuments()
                    ' The temp name takes the document's extension. An existing file at that path
                    ' is opened as it is, without a new download.
                    Dim path = System.IO.Path.ChangeExtension(document.GetDocumentTempFileName(), document.FileExtension)
                    If Not File.Exists(path) Then Await document.DownloadAsync(path)
                    ' UseShellExecute lets the program associated with the file open it; without
                    ' it, Process.Start would try to run the file itself.
                    Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
                Next
            Catch ex As Exception
                MessageService.ShowException(ex)
            End Try
        End Sub

        ''' <summary>One document is saved under a chosen file name, several into a chosen folder.</summary>
        Public Async Function DownloadSelectedDocumentsAsync() As Task
            Dim documents = GetSelectedDocuments()
            If documents.Count = 0 Then Return
            If documents.Count = 1 Then
                Dim path = MessageService.ShowSaveFileDialog(documents(0).Name)
                ' A path that names an existing folder is treated as a cancel, so nothing is
                ' written.
                If String.IsNullOrEmpty(path) OrElse Directory.Exists(path) Then Return
                Await documents(0).DownloadAsync(path)
            Else
                Dim folder = MessageService.ShowFolderBrowserDialog()
                If String.IsNullOrEmpty(folder) Then Return
                For Each document As DocumentItem In documents
                    Await document.DownloadAsync(System.IO.Path.Combine(folder, document.Name))
                Next
            End If
        End Function

        ''' <summary>Moves the selected documents to the recycle bin once the user confirms.</summary>
        Public Async Function DeleteSelectedDocumentsAsync() As Task
            Dim documents = GetSelectedDocuments()
            If documents.Count = 0 Then Return
            Dim question = If(documents.Count = 1, $"Wollen Sie das Dokument '{documents(0).Name}' wirklich löschen?",
                                                   $"Wollen Sie die {documents.Count} ausgewählten Dokumente wirklich löschen?")
            If Not MessageService.ShowYesNoMessageBox(question) Then Return
            Try
                IsBusy = True
                ' IsBusy is reset in Finally. The documents leave the selection only after the
                ' deletion succeeded; a failure propagates with the selection unchanged.
                Await DocumentLibrary.DeleteDocumentsAsync(documents)
            Finally
                IsBusy = False
            End Try
            For Each document As DocumentItem In documents
                RemoveSelectedDocument(document)
            Next
            ' In single selection the current document lives outside the selection collection, so
            ' it is cleared separately.
            If _currentDocument IsNot Nothing AndAlso documents.Contains(_currentDocument) Then _currentDocument = Nothing
            RaiseDocumentsChanged(DocumentsChangedAction.Deleted, documents)
        End Function

        ''' <summary>
        ''' The two overloads differ only in whether the event arguments carry one document or
        ''' several.
        ''' </summary>
        Public Sub RaiseDocumentsChanged(action As DocumentsChangedAction, document As DocumentItem)
            RaiseEvent DocumentsChanged(Me, New DocumentsChangedEventArgs(action, document))
        End Sub

        Public Sub RaiseDocumentsChanged(action As DocumentsChangedAction, documents As IEnumerable(Of DocumentItem))
            RaiseEvent DocumentsChanged(Me, New DocumentsChangedEventArgs(action, documents))
        End Sub
#End Region

#Region "Dialog view models"
        Public Function CreateDocumentPropertiesViewModel(document As DocumentItem) As DocumentPropertiesViewModel
            Return New DocumentPropertiesViewModel(Me, document)
        End Function

        Public Async Function CreateDocumentPropertiesViewModelAsync(fileNames As IEnumerable(Of String)) As Task(Of DocumentPropertiesViewModel)
            ' A dialog opened while the list is still starting waits here, and a failed start
            ' throws to its caller.
            Await WaitInitializedAsync()
            Return New DocumentPropertiesViewModel(Me, fileNames)
        End Function

        Public Async Function CreateDocumentPropertiesViewModelAsync(emailViewModel As EmailViewModel) As Task(Of DocumentPropertiesViewModel)
            Await WaitInitializedAsync()
            Return New DocumentPropertiesViewModel(Me, emailViewModel)
        End Function

        Public Async Function CreateDocumentPropertiesViewModelAsync(items As IEnumerable(Of EmailDataItem)) As Task(Of DocumentPropertiesViewModel)
            Await WaitInitializedAsync()
            Return New DocumentPropertiesViewModel(Me, items)
        End Function

        Public Function CreateSyncLogViewModel() As SyncLogViewModel
            Return New SyncLogViewModel(Me)
        End Function
#End Region

        ''' <summary>
        ''' The delegate is dropped and the handler removed, so the data service's event no longer
        ''' refers to this instance.
        ''' </summary>
        Protected Overrides Sub OnDisposing()
            ShowNewDocumentsDelegate = Nothing
            RemoveHandler DataService.SelectedParameterChanged, AddressOf DataService_SelectedParameterChanged
            _selectedDocumentsCollection.Clear()
            MyBase.OnDisposing()
        End Sub

#Region "Factory"
        ''' <summary>
        ''' Starts the list and returns at once; a failed start is handed to onError.
        ''' </summary>
        Protected Sub StartInitialize(onError As Action(Of Exception))
            ' The caller is not made to wait. The continuation runs only on failure, and
            ' GetBaseException unwraps the AggregateException. onError may be Nothing, and the
            ' faulted task stays stored for WaitInitializedAsync.
            _initializeTask = InitializeAsync(Nothing)
            _initializeTask.ContinueWith(Sub(t) onError?.Invoke(t.Exception.GetBaseException()), TaskContinuationOptions.OnlyOnFaulted)
        End Sub

        Protected Function StartInitializeAsync(client As ClientContext) As Task
            ' Here the caller awaits the start itself, so its failure reaches that caller.
            _initializeTask = InitializeAsync(client)
            Return _initializeTask
        End Function
#End Region
    End Class

    ''' <summary>
    ''' The document list with the host's client settings (grid columns, filters, add options).
    ''' </summary>
    Public Class DocumentListViewModel(Of TClientSettings)
        Inherits DocumentListViewModel

        ''' <summary>
        ''' The constructor is Private, so instances come only from the shared factories below.
        ''' </summary>
        Private Sub New(messageService As IMessageService, dataService As IDocumentListDataService(Of TClientSettings), webApiClient As IWebApiClient)
            MyBase.New(messageService, dataService, webApiClient)
        End Sub

        Public ReadOnly Property ClientSettings As TClientSettings
            Get
                ' The DirectCast holds because the constructor accepts only a data service of the
                ' generic interface.
                Return DirectCast(DataService, IDocumentListDataService(Of TClientSettings)).ClientSettings
            End Get
        End Property

        ''' <summary>Returns at once while the list signs in and loads; failures go to onError.</summary>
        Public Shared Function CreateDocumentListViewModel(messageService As IMessageService, dataService As IDocumentListDataService(Of TClientSettings),
                                                           webApiClient As IWebApiClient, onError As Action(Of Exception)) As DocumentListViewModel(Of TClientSettings)
            ' The view model is returned while initialization is still running. Callers can check
            ' InitializeCompleted, and dialog factories wait for the start.
            Dim viewModel As New DocumentListViewModel(Of TClientSettings)(messageService, dataService, webApiClient)
            viewModel.StartInitialize(onError)
            Return viewModel
        End Function

        ''' <summary>Returns once the list has signed in and loaded; failures reach the caller.</summary>
        Public Shared Async Function CreateDocumentListViewModelAsync(messageService As IMessageService, dataService As IDocumentListDataService(Of TClientSettings),
                                                                      webApiClient As IWebApiClient) As Task(Of DocumentListViewModel(Of TClientSettings))
            Dim viewModel As New DocumentListViewModel(Of TClientSettings)(messageService, dataService, webApiClient)
            Await viewModel.StartInitializeAsync(Nothing)
            Return viewModel
        End Function

        ''' <summary>As above, with a client that has already signed in.</summary>
        Friend Shared Async Function CreateDocumentListViewModelAsync(messageService As IMessageService, dataService As IDocumentListDataService(Of TClientSettings),
                                                                      webApiClient As IWebApiClient, client As ClientContext) As Task(Of DocumentListViewModel(Of TClientSettings))
            ' This overload is Friend, and InternalsVisibleTo makes it reachable for the test
            ' assembly.
            Dim viewModel As New DocumentListViewModel(Of TClientSettings)(messageService, dataService, webApiClient)
            Await viewModel.StartInitializeAsync(client)
            Return viewModel
        End Function
    End Class
End Namespace
