Namespace Boxx
    ''' <summary>
    ''' The inbox of the document list: its setting (stored in the user settings as JSON), the box
    ''' query, and the signed-in user's read states, kept by the Web API per document UniqueId.
    ''' </summary>
    Public Class MaxxBoxx
        Inherits BindingObjectBase

        Friend Sub New(documentListViewModel As DocumentListViewModel)
            _DocumenListViewModel = documentListViewModel
            Dim json = documentListViewModel.DataService.UserSettings.MaxxBoxxSettingJsonString
            _Setting = If(String.IsNullOrEmpty(json), New MaxxBoxxSetting(), MaxxBoxxSetting.FromJsonString(json))
        End Sub

        Private ReadOnly _DocumenListViewModel As DocumentListViewModel
        Public ReadOnly Property DocumenListViewModel As DocumentListViewModel
            Get
                Return _DocumenListViewModel
            End Get
        End Property

        Private _Setting As MaxxBoxxSetting
        Public ReadOnly Property Setting As MaxxBoxxSetting
            Get
                Return _Setting
            End Get
        End Property

        ''' <summary>The query of the list, which the box fills with the setting's values.</summary>
        Public ReadOnly Property DocumentQuery As DocumentQueryDefinition
            Get
                Return DocumenListViewModel.DocumentLibrary.DocumentQuery
            End Get
        End Property

        Public ReadOnly Property NotificationIsEnabled As Boolean
            Get
                Return Setting.NotificationIsEnabled
            End Get
        End Property

        Private _countUnreadDocuments As Integer = 0
        Public ReadOnly Property CountUnreadDocuments As Integer
            Get
                Return _countUnreadDocuments
            End Get
        End Property

        Private ReadOnly Property UserId As Guid
            Get
                Return DocumenListViewModel.ClientContext.CurrentUserAadObjectId
            End Get
        End Property

        Private ReadOnly Property WebApiClient As IWebApiClient
            Get
                Return DocumenListViewModel.WebApiClient
            End Get
        End Property

        Private ReadOnly Property BoxxDocuments As IEnumerable(Of DocumentItem)
            Get
                Return DocumenListViewModel.DocumentLibrary.DocumentItems
            End Get
        End Property

        ''' <summary>Fills the list's query with the setting's values.</summary>
        Friend Sub ApplyToQuery()
            DocumentQuery.SetMaxxBoxxParameterValues(Setting)
        End Sub

        ''' <summary>
        ''' Takes the edited setting with the edited query's values, stores it in the user settings
        ''' and fills the list's query with it.
        ''' </summary>
        Public Sub ApplySetting(setting As MaxxBoxxSetting, query As DocumentQueryDefinition)
            _Setting = setting.Clone(query)
            DocumenListViewModel.DataService.UserSettings.MaxxBoxxSettingJsonString = _Setting.ToJsonString()
            ApplyToQuery()
            OnPropertyChanged(NameOf(Me.Setting))
            OnPropertyChanged(NameOf(Me.NotificationIsEnabled))
        End Sub

        ''' <summary>
        ''' Sets IsUnread of the loaded box documents from the stored read states. A document with
        ''' no stored state, or whose content or properties changed since, is unread. The states of
        ''' new documents are stored, and states of documents no longer in the box are removed.
        ''' Returns the documents that were new to the box.
        ''' </summary>
        Friend Async Function RefreshReadStatesAsync() As Task(Of IEnumerable(Of DocumentItem))
            Dim states = (Await WebApiClient.GetDocumentReadStatesAsync(UserId)).ToDictionary(Function(s) s.DocumentUniqueId)
            Dim newDocuments As New List(Of DocumentItem)
            For Each document As DocumentItem In BoxxDocuments
                Dim state As DataContracts.DocumentReadState = Nothing
                If states.TryGetValue(document.UniqueId, state) AndAlso state.ContentVersion = document.ContentVersion AndAlso state.DocConcurrencyNumber = document.DocConcurrencyNumber Then
                    document.IsUnread = state.IsUnread
                Else
                    document.IsUnread = True
                    newDocuments.Add(document)
                End If
                states.Remove(document.UniqueId)
            Next
            If newDocuments.Count > 0 Then
                Await WebApiClient.StoreDocumentReadStatesAsync(UserId, newDocuments.Select(Function(d) d.ToDocumentReadState()).ToList())
            End If
            If states.Count > 0 Then
                Await WebApiClient.RemoveDocumentReadStatesAsync(UserId, states.Keys.ToList())
            End If
            RefreshCountUnreadDocuments()
            Return newDocuments
        End Function

        Private Sub RefreshCountUnreadDocuments()
            SetProperty(_countUnreadDocuments, BoxxDocuments.Count(Function(d) d.IsUnread.GetValueOrDefault()), NameOf(CountUnreadDocuments))
        End Sub

        ''' <summary>Marks the documents read (isUnread False) or unread for the signed-in user.</summary>
        Public Async Function SetDocumentReadStatesAsync(isUnread As Boolean, documents As IEnumerable(Of DocumentItem)) As Task
            Dim items = documents.ToList()
            If items.Count = 0 Then Return
            Await WebApiClient.UpdateDocumentReadStatesAsync(UserId, isUnread, items.Select(Function(d) d.UniqueId).ToList())
            For Each document As DocumentItem In items
                document.IsUnread = isUnread
            Next
            RefreshCountUnreadDocuments()
        End Function

        ''' <summary>
        ''' Sets the documents to the setting's finished state and saves them; those no longer
        ''' matching the box leave the list.
        ''' </summary>
        Public Async Function SetDocumentIsFinishedAsync(documents As IEnumerable(Of DocumentItem)) As Task
            If String.IsNullOrEmpty(Setting.StateFinished) Then
                Throw New MIVETIAException("Es ist kein 'Erledigt'-Status in den Optionen festgelegt.")
            End If
            Dim items = documents.ToList()
            For Each document As DocumentItem In items
                If Not document.EditInProgress() Then document.BeginEdit()
                document.State = Setting.StateFinished
            Next
            Await SaveDocumentsAsync(items)
        End Function

        ''' <summary>Saves the document shown in the box's properties pane.</summary>
        Public Async Function SaveCurrentDocumentAsync() As Task
            Dim document As DocumentItem = DocumenListViewModel.SelectedDocument
            If document Is Nothing Then Return
            document.ValidateObject()
            Await SaveDocumentsAsync({document})
        End Function

        Private Async Function SaveDocumentsAsync(documents As IList(Of DocumentItem)) As Task
            Dim removed As New List(Of DocumentItem)
            For Each document As DocumentItem In documents
                Await document.ExecuteUpdateAsync()
                If document.EditInProgress() Then document.EndEdit()
                If Not DocumentQuery.DocumentEqualsMaxxBoxxParameterValues(document) Then
                    DocumenListViewModel.RemoveSelectedDocument(document)
                    DocumenListViewModel.DocumentLibrary.RemoveDocument(document)
                    removed.Add(document)
                End If
            Next
            If removed.Count > 0 Then
                Await WebApiClient.RemoveDocumentReadStatesAsync(UserId, removed.Select(Function(d) d.UniqueId).ToList())
            End If
            RefreshCountUnreadDocuments()
            DocumenListViewModel.RaiseDocumentsChanged(DocumentsChangedAction.Modified, documents)
        End Function
    End Class
End Namespace
