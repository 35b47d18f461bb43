' Loads keywords through the web API client into an editable collection, lets the user delete
' entries, and sends deletions, new names and renames back in one request. The view model can be
' built in two ways. One factory returns it at once and loads on a background task, sending load
' errors to a callback. The other awaits loading before returning. InitializeAsync must first
' initialize the data service and give its settings to the client; KeywordCollection stays Nothing
' until that load succeeds, and deleting and saving both read that collection.
Imports MIVETIA.MaxxClient.Taxonomy

Namespace ViewModel
    Public Class KeywordConfigViewModel
        Inherits ConfigViewModelBase

#Region "PublicMethods"
        ''' <summary>
        ''' The caller gets the view model before loading ends, so KeywordCollection and
        ''' InitializeCompleted may still be unset; an exception thrown while loading reaches only
        ''' exceptionCallback.
        ''' </summary>
        Public Shared Function CreateKeywordConfigViewModel(webApiClient As IWebApiClient, dataService As IDataService, messageService As IMessageService, exceptionCallback As Action(Of Exception)) As KeywordConfigViewModel

            Dim viewModel As New KeywordConfigViewModel(webApiClient, dataService, messageService)

            ' The task runs on the thread pool and is not returned, so nothing awaits it.
            System.Threading.Tasks.Task.Run(Async Function()
                                                Try
                                                    Await viewModel.InitializeAsync()
                                                Catch ex As Exception
                                                    exceptionCallback(ex)
                                                End Try
                                            End Function)

            Return viewModel
        End Function

        ''' <summary>
        ''' Any exception from InitializeAsync reaches the caller through the returned task.
        ''' </summary>
        Public Shared Async Function CreateKeywordConfigViewModelAsync(webApiClient As IWebApiClient, dataService As IDataService, messageService As IMessageService) As Task(Of KeywordConfigViewModel)
            Dim viewModel As New KeywordConfigViewModel(webApiClient, dataService, messageService)
            Await viewModel.InitializeAsync()

            Return viewModel
        End Function
#End Region

#Region "Constructor"
        Private Sub New(webApiClient As IWebApiClient, dataService As IDataService, messageService As IMessageService)
            ' The program key and database guid are read from the data service once, here, and
            ' handed to the base class.
            MyBase.New(webApiClient, dataService.ProgramKey, dataService.DatabaseGuid)
            _DataService = dataService
            _MessageService = messageService
        End Sub
#End Region

#Region "Properties"
        Private _DataService As IDataService = Nothing
        Private ReadOnly Property DataService As IDataService
            Get
                Return _DataService
            End Get
        End Property

        Private _MessageService As IMessageService = Nothing
        Private ReadOnly Property MessageService As IMessageService
            Get
                Return _MessageService
            End Get
        End Property

        Private _keywordCollection As KeywordConfigItemCollection = Nothing
        Public ReadOnly Property KeywordCollection As KeywordConfigItemCollection
            Get
                Return _keywordCollection
            End Get
        End Property

        Private _selectedKeyword As KeywordConfigItem = Nothing
        Public Property SelectedKeyword As KeywordConfigItem
            Get
                Return _selectedKeyword
            End Get
            Set(value As KeywordConfigItem)
                SetProperty(_selectedKeyword, value)
            End Set
        End Property

#End Region

#Region "Public Methods"
        Public Sub DeleteSelectedKeyword()
            ' The keyword is removed only after the user answers yes; SaveAsync builds its delete
            ' list from KeywordCollection.DeletedItems.
            If MessageService.ShowYesNoMessageBox(String.Format("Wollen Sie die Kategorie '{0}' wirklich löschen?", SelectedKeyword.Name)) Then
                KeywordCollection.Remove(SelectedKeyword)
            End If
        End Sub
#End Region

#Region "Private Methods"

        Private Async Function InitializeAsync() As Task
            Try
                ' Busy is set before any await, and the Finally block clears it even when loading
                ' fails.
                IsBusy = True

                ' Order matters: the data service is initialized before its Settings are given to
                ' the client, and the client gets those settings before GetKeywords is called.
                Await DataService.InitializeAsync
                WebApiClient.SetCurrentSettings(DataService.Settings)

                ' Keywords laden
                Dim keywords = From k In Await WebApiClient.GetKeywords Select New KeywordConfigItem(k.TermGuid, k.Name)
                ' The property name is passed explicitly because the read-only KeywordCollection
                ' has no setter to supply it.
                SetProperty(_keywordCollection, New KeywordConfigItemCollection(keywords), "KeywordCollection")
                ' The edit session opened here is closed by EndEdit in SaveAsync once a store
                ' succeeds.
                KeywordCollection.BeginEdit()
                ' This flag is set only when the whole load succeeds.
                InitializeCompleted = True
            Finally
                IsBusy = False
            End Try
        End Function

        Public Async Function SaveAsync() As Task
            Try
                IsBusy = True
                ' Validation runs before the request is built or sent.
                KeywordCollection.ValidateObject()

                ' One request carries three lists: ids of deleted items, names of new items, and
                ' id/name pairs of renamed items. New items with an empty name are dropped, so new
                ' items named "A" and "" send only "A".
                Dim requestData As New DataContracts.StoreKeywordsRequestData With {
                                     .DeleteKeywords = (From k In KeywordCollection.DeletedItems Select k.Id),
                                     .NewKeywords = (From k In KeywordCollection Where k.IsNew And Not String.IsNullOrEmpty(k.Name) Select k.Name),
                                     .ModifiedKeywords = (From k In KeywordCollection Where k.IsRenamed Select New DataContracts.Keyword With {.TermGuid = k.Id, .Name = k.Name})}

                Await WebApiClient.StoreKeywords(requestData)

                ' EndEdit and the keyword cache reset happen only after StoreKeywords completes;
                ' if it fails, both are skipped and the edit session stays open.
                KeywordCollection.EndEdit()

                ' Cache zurücksetzen
                Caching.Cache.ResetKeywords()
            Finally
                IsBusy = False
            End Try
        End Function
#End Region

    End Class


End Namespace
