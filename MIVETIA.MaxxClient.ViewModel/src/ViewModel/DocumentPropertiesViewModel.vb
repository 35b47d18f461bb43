' Turns a set of sources into new documents in a document library, or edits the properties of one
' existing document, and shows the current one in a document view while the user fills in its
' properties. Sources are local files and folders, e-mails or their attachments picked in an
' e-mail view, or raw e-mail data items, all held in one queue of FileAddInformation entries.
' Construction fills the queue, and each call to CreateNewDocumentAsync takes the next entry and
' turns it into the current unsaved document. Save then stores that document, or the whole
' remaining queue at once, and reports per-file problems through SaveResult and
' SaveResultInfoItem.
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports Microsoft.SharePoint.Client
Imports MIVETIA.MaxxClient.DocumentViewer
Imports MIVETIA.MaxxClient.Email
Imports MIVETIA.MaxxClient.Email.OutlookDataObject
Imports MIVETIA.MaxxClient.Document
Imports MIVETIA.MaxxClient.List

Namespace ViewModel

    ''' <summary>
    ''' Either edits an existing document, or adds queued sources as new documents one after
    ''' another. In the second case CurrentSourceFile, CurrentFileIndex and CurrentDocument always
    ''' refer to the same entry.
    ''' </summary>
    Public Class DocumentPropertiesViewModel

        Inherits ViewModelBase

        ''' <summary>
        ''' Returned by Save. Completed is False when the current document was not finished, or when
        ''' another queued file has just become the current document and still needs its properties
        ''' edited.
        ''' </summary>
        Public Class SaveResult

            ''' <summary>
            ''' The one-argument form shows the file-name column and hides the e-mail column, which
            ''' suits plain file uploads.
            ''' </summary>
            Friend Sub New(completed As Boolean)
                Me.New(completed, True, False)
            End Sub

            Friend Sub New(completed As Boolean, filenameColumnIsVisible As Boolean, emailColumnIsVisible As Boolean)
                _Completed = completed
                _EmailColumnIsVisible = emailColumnIsVisible
                _FilenameColumnIsVisible = filenameColumnIsVisible
            End Sub

            Private _Completed As Boolean
            Public ReadOnly Property Completed As Boolean
                Get
                    Return _Completed
                End Get
            End Property

            Private _EmailColumnIsVisible As Boolean
            Public ReadOnly Property EmailColumnIsVisible As Boolean
                Get
                    Return _EmailColumnIsVisible
                End Get
            End Property

            Private _FilenameColumnIsVisible As Boolean
            Public ReadOnly Property FilenameColumnIsVisible As Boolean
                Get
                    Return _FilenameColumnIsVisible
                End Get
            End Property

            ''' <summary>
            ''' Filled only by AddMultipleFiles, with one entry for each source that failed, was
            ''' declined by the user or could not have its original deleted.
            ''' </summary>
            Private _Infos As New List(Of SaveResultInfoItem)
            Public ReadOnly Property Infos As List(Of SaveResultInfoItem)
                Get
                    Return _Infos
                End Get
            End Property

        End Class

        ''' <summary>
        ''' A single line of the report that Save returns after a multi-file upload. Which of its
        ''' texts are filled mirrors the column flags that AddMultipleFiles passes to SaveResult.
        ''' </summary>
        Public Class SaveResultInfoItem

            ''' <summary>
            ''' An attachment shows its name and its e-mail's info, a whole e-mail only the e-mail
            ''' info (DocumentName stays Nothing), and a plain file or a dropped e-mail item only
            ''' its file name.
            ''' </summary>
            Friend Sub New(fileInformation As FileAddInformation, infoMessage As String)
                If fileInformation.AttachementItem IsNot Nothing Then
                    _DocumentName = fileInformation.AttachementItem.DisplayName
                    _EmailInfotext = GetEmailInfotext(fileInformation.EmailItem)
                Else
                    If fileInformation.EmailItem IsNot Nothing Then
                        _EmailInfotext = GetEmailInfotext(fileInformation.EmailItem)
                    Else
                        _DocumentName = fileInformation.FileInfo
                    End If
                End If
                _InfoMessage = infoMessage
            End Sub

            Private _DocumentName As String
            Public ReadOnly Property DocumentName As String
                Get
                    Return _DocumentName
                End Get
            End Property

            Private _InfoMessage As String
            Public ReadOnly Property InfoMessage As String
                Get
                    Return _InfoMessage
                End Get
            End Property

            Private _EmailInfotext As String
            Public ReadOnly Property EmailInfotext As String
                Get
                    Return _EmailInfotext
                End Get
            End Property

            ''' <summary>
            ''' Builds two lines: the folder name with the e-mail time in the format dd.MM.yyyy,
            ''' HH:mm followed by "Uhr", then "Von:" plus the sender for incoming mail, or "An:"
            ''' plus the recipients for any other direction.
            ''' </summary>
            Private Function GetEmailInfotext(emailItem As EmailItem) As String
                Dim senderRecipient As String
                If emailItem.Direction = EmailItem.EmailDirection.Incoming Then
                    senderRecipient = $"Von: {emailItem.SenderEmailAddress}"
                Else
                    senderRecipient = $"An: {emailItem.Recipients}"
                End If
                Return $"{emailItem.FolderName}, {emailItem.EmailDateTime:dd.MM.yyyy, HH:mm} Uhr{Environment.NewLine}{senderRecipient}"
            End Function

        End Class

        ''' <summary>
        ''' One queued source. The constructor used decides its kind: a file path, a whole e-mail,
        ''' an e-mail attachment with its parent e-mail, or an e-mail data item. The fields of the
        ''' other kinds stay Nothing.
        ''' </summary>
        Friend Class FileAddInformation

            Friend Sub New(path As String)
                _Path = path
            End Sub

            Friend Sub New(emailItem As EmailItem)
                _EmailItem = emailItem
            End Sub

            ''' <summary>
            ''' isLastAttachement marks the last selected attachment of its e-mail. DeleteSourceFile
            ''' deletes the parent e-mail only for that entry, so the e-mail survives until all of
            ''' its selected attachments have been handled.
            ''' </summary>
            Friend Sub New(attachementItem As AttachmentItem, emailItem As EmailItem, isLastAttachement As Boolean)
                Me.New(emailItem)
                _AttachementItem = attachementItem
                _IsLastAttachement = isLastAttachement
            End Sub

            Friend Sub New(emailDataItem As EmailDataItem)
                _EmailDataItem = emailDataItem
            End Sub

            Private _Path As String
            Public ReadOnly Property Path As String
                Get
                    Return _Path
                End Get
            End Property

            Private _EmailItem As EmailItem
            Public ReadOnly Property EmailItem As EmailItem
                Get
                    Return _EmailItem
                End Get
            End Property

            Private _AttachementItem As AttachmentItem
            Public ReadOnly Property AttachementItem As AttachmentItem
                Get
                    Return _AttachementItem
                End Get
            End Property

            Private _IsLastAttachement As Boolean = False
            Public ReadOnly Property IsLastAttachement As Boolean
                Get
                    Return _IsLastAttachement
                End Get
            End Property

            Private _EmailDataItem As EmailDataItem
            Public ReadOnly Property EmailDataItem As EmailDataItem
                Get
                    Return _EmailDataItem
                End Get
            End Property

            ''' <summary>
            ''' The e-mail object is checked before the e-mail data item, and a plain file path
            ''' gives Nothing. An empty result makes later code skip the contact lookup and the
            ''' contact address update.
            ''' </summary>
            Public ReadOnly Property EmailAddress As String
                Get
                    If EmailItem IsNot Nothing Then
                        Return EmailItem.EmailAddress
                    Else
                        If EmailDataItem IsNot Nothing Then
                            Return EmailDataItem.EmailAddress
                        Else
                            Return Nothing
                        End If
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Precedence is attachment name, then e-mail subject, then data-item file name, then
            ''' the file-name part of the path. For example, a path C:\in\a.pdf yields "a.pdf".
            ''' </summary>
            Public ReadOnly Property FileInfo As String
                Get
                    If AttachementItem IsNot Nothing Then
                        Return AttachementItem.DisplayName
                    Else
                        If EmailItem IsNot Nothing Then
                            Return EmailItem.Subject
                        Else
                            If EmailDataItem IsNot Nothing Then
                                Return EmailDataItem.FileName
                            Else
                                Return System.IO.Path.GetFileName(Path)
                            End If
                        End If
                    End If
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Edit mode for an existing document. BeginEdit is called only when no edit is already
        ''' open, and it is paired with EndEdit in SaveExistingDocument or with CancelEdit in
        ''' OnDisposing. The files queue stays empty in this mode.
        ''' </summary>
        Friend Sub New(documentListViewModel As DocumentListViewModel, document As DocumentItem)
            _ListViewModel = documentListViewModel
            _DocumentViewManager = New DocumentViewManager(documentListViewModel.WebApiClient, True)
            Me.CurrentDocument = document
            If (Not Me.CurrentDocument.EditInProgress) Then
                Me.CurrentDocument.BeginEdit()
            End If
            DialogTitle = "Eigenschaften bearbeiten"
        End Sub

        ''' <summary>
        ''' The public add-mode constructors all forward to the private one below and differ only in
        ''' which kind of source they pass.
        ''' </summary>
        Friend Sub New(documentListViewModel As DocumentListViewModel, fileName As String)
            Me.New(documentListViewModel, fileName, Nothing, True, Nothing, Nothing)
        End Sub

        Friend Sub New(documentListViewModel As DocumentListViewModel, fileNames As IEnumerable(Of String))
            Me.New(documentListViewModel, Nothing, fileNames, False, Nothing, Nothing)
        End Sub

        Friend Sub New(documentListViewModel As DocumentListViewModel, emailViewModel As EmailViewModel)
            Me.New(documentListViewModel, Nothing, Nothing, False, emailViewModel, Nothing)
        End Sub

        Friend Sub New(documentListViewModel As DocumentListViewModel, emailDataItems As IEnumerable(Of EmailDataItem))
            Me.New(documentListViewModel, Nothing, Nothing, False, Nothing, emailDataItems)
        End Sub

        ''' <summary>
        ''' Add mode. Exactly one source kind is expected. Invalid or empty input throws
        ''' ArgumentException before any document is created.
        ''' </summary>
        Private Sub New(documentListViewModel As DocumentListViewModel, fileName As String, fileNames As IEnumerable(Of String), singleFile As Boolean, emailViewModel As EmailViewModel, emailDataItems As IEnumerable(Of EmailDataItem))
            _ListViewModel = documentListViewModel
            _DocumentViewManager = New DocumentViewManager(documentListViewModel.WebApiClient, False)
            _EmailViewModel = emailViewModel
            ' _EmailViewModel is assigned above before AddSelectedEmails runs, because
            ' AddEmailFiles reads its AddOption.
            If emailViewModel IsNot Nothing Then
                _IsEmailImport = True
                AddSelectedEmails(emailViewModel)
                _DeleteSourceFileIsVisible = True
            Else
                If emailDataItems IsNot Nothing Then
                    ' In the e-mail data path DeleteSourceFileIsVisible stays False, which matches
                    ' DeleteSourceFile never deleting data items.
                    If emailDataItems.Count = 0 Then
                        Throw New ArgumentException("Invalid email data items.")
                    End If
                    AddEmailFiles(emailDataItems)
                Else
                    If singleFile Then
                        If String.IsNullOrEmpty(fileName) Then
                            Throw New ArgumentException("Invalid file name.")
                        End If
                        ' Paths that do not exist are skipped silently by AddFileNames, so the
                        ' count check below is what reports them.
                        AddFileNames({fileName})
                    Else
                        If (fileNames Is Nothing) OrElse (fileNames.Count = 0) Then
                            Throw New ArgumentException("Invalid file names.")
                        End If
                        AddFileNames(fileNames)
                    End If
                    ' Catches the case where every given path was missing, or every folder was
                    ' empty.
                    If FilesToAdd.Count = 0 Then
                        If singleFile Then
                            Throw New ArgumentException("File not found.")
                        Else
                            Throw New ArgumentException("Files not found.")
                        End If
                    End If
                    _DeleteSourceFileIsVisible = True
                End If
            End If
            ' The total is taken before CreateNewDocument starts removing entries from the queue.
            ' It stays fixed and feeds the "Datei x von y" texts.
            TotalFilesCount = FilesToAdd.Count
            _MultipleFiles = TotalFilesCount > 1
            ' Restores the user's last delete-original choice only when the option is shown. The
            ' property setter writes the same value back to the settings.
            If Me.DeleteSourceFileIsVisible AndAlso Me.ListViewModel.DataService.UserSettings.DeleteSourceFileIsChecked.HasValue Then
                Me.DeleteSourceFileIsChecked = Me.ListViewModel.DataService.UserSettings.DeleteSourceFileIsChecked.Value
            End If
            ' An Async Sub, so the constructor can return before the first document exists. Any
            ' failure is shown through the message service instead of reaching the caller.
            CreateNewDocument()
        End Sub

        ''' <summary>
        ''' A method of its own, so that the file paths do not load the WPF-bound EmailViewModel
        ''' (Mono has no WPF).
        ''' </summary>
        Private Sub AddSelectedEmails(emailViewModel As EmailViewModel)
            ' An empty selection throws. With the attachments option, an e-mail whose attachments
            ' are all unselected adds nothing to the queue.
            Dim selectedEmails = emailViewModel.GetSelectedEmails()
            If selectedEmails.Count = 0 Then
                Throw New ArgumentException("No Emails selected.")
            End If
            AddEmailFiles(selectedEmails)
        End Sub

        Private Sub AddFileNames(path As IEnumerable(Of String))
            ' Walks folders recursively. The files directly inside a folder are queued before its
            ' subfolders are considered. Any entry that is neither an existing folder nor an
            ' existing file is ignored.
            For Each directoryOrFileName In path
                If Directory.Exists(directoryOrFileName) Then
                    AddFileNames(Directory.GetFiles(directoryOrFileName))
                    Dim subDirectories = Directory.GetDirectories(directoryOrFileName)
                    If subDirectories.Count > 0 Then
                        ' The subfolder question is asked once and cached in IncludeSubFolder. The
                        ' same answer then applies to every folder met later, nested ones
                        ' included.
                        If (Not IncludeSubFolder.HasValue) Then
                            IncludeSubFolder = Me.ListViewModel.MessageService.ShowYesNoMessageBox("Wollen Sie auch die Dateien aller Unterordner übernehmen?")
                        End If
                        If IncludeSubFolder.Value Then
                            AddFileNames(subDirectories)
                        End If
                    End If
                Else
                    If System.IO.File.Exists(directoryOrFileName) Then
                        ' 500 * 1024 * 1024 is 524,288,000 bytes and fits in an Integer. A file of
                        ' exactly that size passes, and one byte more throws before it is queued.
                        If (New FileInfo(directoryOrFileName)).Length > 500 * 1024 * 1024 Then
                            Throw New MIVETIAException("Ein Upload ist nur bis zu einer Dateigröße von 500 MB möglich. Größere Dateien können direkt am SharePoint hochgeladen werden.")
                        End If
                        FilesToAdd.Add(New FileAddInformation(directoryOrFileName))
                        ' Checked after every addition, so the queue fails as soon as it reaches
                        ' 51 entries rather than after the whole walk.
                        CheckMaxFiles(FilesToAdd.Count)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' With the attachments option each selected attachment becomes its own entry. Otherwise
        ''' the whole e-mail is one entry.
        ''' </summary>
        Private Sub AddEmailFiles(selectedEmails As IEnumerable(Of EmailItem))
            For Each selectedEmail In selectedEmails
                If Me.EmailViewModel.AddOption = EmailAddOption.AddAttachements Then
                    Dim selectedAttachements = selectedEmail.AttachmentItems.Where(Function(a)
                                                                                       Return a.IsSelected
                                                                                   End Function)
                    If selectedAttachements.Count > 0 Then
                        For Each attachement In selectedAttachements
                            ' "Is" compares references, so only the attachment that is the last of
                            ' this e-mail's selection gets the flag.
                            FilesToAdd.Add(New FileAddInformation(attachement, selectedEmail, attachement Is selectedAttachements.Last))
                            CheckMaxFiles(FilesToAdd.Count)
                        Next
                    End If
                Else
                    FilesToAdd.Add(New FileAddInformation(selectedEmail))
                    CheckMaxFiles(FilesToAdd.Count)
                End If
            Next
        End Sub

        Private Sub AddEmailFiles(emailDataItems As IEnumerable(Of EmailDataItem))
            For Each emailDataItem In emailDataItems
                FilesToAdd.Add(New FileAddInformation(emailDataItem))
                CheckMaxFiles(FilesToAdd.Count)
            Next
        End Sub

        ''' <summary>
        ''' Allows up to 50. For example, a count of 50 passes and 51 throws.
        ''' </summary>
        Public Shared Sub CheckMaxFiles(count As Integer)
            If count > 50 Then
                Throw New MIVETIAException("Es können maximal 50 Dateien gleichzeitig hochgeladen werden.")
            End If
        End Sub

        ''' <summary>
        ''' Nothing means the user has not been asked yet. After the first prompt it holds the
        ''' answer.
        ''' </summary>
        Private Property IncludeSubFolder As Boolean? = Nothing
        Private Property RefreshDocumentListItems As Boolean = False
        ''' <summary>
        ''' A FIFO queue: CreateNewDocumentAsync always takes and removes entry 0. It is empty in
        ''' edit mode.
        ''' </summary>
        Private ReadOnly Property FilesToAdd As New List(Of FileAddInformation)

        Private _ListViewModel As DocumentListViewModel
        Public ReadOnly Property ListViewModel As DocumentListViewModel
            Get
                Return _ListViewModel
            End Get
        End Property

        Private _EmailViewModel As EmailViewModel
        Private ReadOnly Property EmailViewModel As EmailViewModel
            Get
                Return _EmailViewModel
            End Get
        End Property

        Private _IsEmailImport As Boolean = False
        Public ReadOnly Property IsEmailImport As Boolean
            Get
                Return _IsEmailImport
            End Get
        End Property

        ''' <summary>
        ''' The queue entry behind CurrentDocument. It is used for the contact lookup, the deletion
        ''' of the original and the error report lines.
        ''' </summary>
        Private Property CurrentSourceFile As FileAddInformation = Nothing

        'Anzahl aller Dateien, die hochgeladen werden
        Private Property TotalFilesCount As Integer = 0

        'Index der aktuellen Datei, die hochgeladen wird
        Private Property CurrentFileIndex As Integer = -1

        Private _MultipleFiles As Boolean = False
        Public ReadOnly Property MultipleFiles As Boolean
            Get
                Return _MultipleFiles
            End Get
        End Property

        Private _DeleteSourceFileIsVisible As Boolean = False
        Public ReadOnly Property DeleteSourceFileIsVisible As Boolean
            Get
                Return _DeleteSourceFileIsVisible
            End Get
        End Property

        Private _DocumentViewManager As DocumentViewManager = Nothing
        Public ReadOnly Property DocumentViewManager As DocumentViewManager
            Get
                Return _DocumentViewManager
            End Get
        End Property

        ''' <summary>
        ''' When False, Save never re-runs the list query, even after documents were stored.
        ''' </summary>
        Private _autoRefreshDocumentListItems As Boolean = True
        Public Property AutoRefreshDocumentListItems As Boolean
            Get
                Return _autoRefreshDocumentListItems
            End Get
            Set(value As Boolean)
                SetProperty(_autoRefreshDocumentListItems, value)
            End Set
        End Property

        Private _currentDocument As DocumentItem = Nothing
        Public Property CurrentDocument As DocumentItem
            Get
                Return _currentDocument
            End Get
            Set(value As DocumentItem)
                ' Reacts only when SetProperty reports a change. The view is then cleared or
                ' shown, and a matching editor is fetched from the list view model, so the two
                ' always follow the current document.
                If SetProperty(_currentDocument, value) Then
                    If value Is Nothing Then
                        DocumentViewManager.Clear()
                        CurrentDocumentEditor = Nothing
                    Else
                        DocumentViewManager.ShowDocument(value)
                        CurrentDocumentEditor = Me.ListViewModel.GetEditor(value)
                    End If
                End If
            End Set
        End Property

        Private _currentDocumentEditor As DocumentItemEditor = Nothing
        Public Property CurrentDocumentEditor As DocumentItemEditor
            Get
                Return _currentDocumentEditor
            End Get
            Set(value As DocumentItemEditor)
                SetProperty(_currentDocumentEditor, value)
            End Set
        End Property

        Private _propertiesOption As PropertiesOption = PropertiesOption.SingleDocument
        Public Property PropertiesOption As PropertiesOption
            Get
                Return _propertiesOption
            End Get
            Set(value As PropertiesOption)
                SetProperty(_propertiesOption, value)
            End Set
        End Property

        Private _deleteSourceFileIsChecked As Boolean
        Public Property DeleteSourceFileIsChecked As Boolean
            Get
                Return _deleteSourceFileIsChecked
            End Get
            Set(value As Boolean)
                ' A change is also written straight to the user settings, so the choice carries
                ' over to the next dialog.
                If SetProperty(_deleteSourceFileIsChecked, value) Then
                    Me.ListViewModel.DataService.UserSettings.DeleteSourceFileIsChecked = value
                End If
            End Set
        End Property

        Public ReadOnly Property TitleDeleteSourceFile As String
            Get
                If Me.IsEmailImport Then
                    Return "Original E-Mail löschen"
                Else
                    Return "Original Dokument löschen"
                End If
            End Get
        End Property

        Private _dialogTitle As String
        Public Property DialogTitle As String
            Get
                Return _dialogTitle
            End Get
            Set(value As String)
                SetProperty(_dialogTitle, value)
            End Set
        End Property

        ''' <summary>
        ''' CurrentFileIndex is zero-based, so the display adds 1. For example, index 0 with 3 files
        ''' gives "Datei 1 von 3".
        ''' </summary>
        Private Function GetBusyTextUpload() As String
            Return $"Bitte warten, Datei {CurrentFileIndex + 1} von {TotalFilesCount} wird hochgeladen."
        End Function

        ''' <summary>
        ''' Caches contact list items by e-mail address for the lifetime of this view model. Only
        ''' successful lookups are stored, and UpdateKontaktEmailAddress treats a present key as
        ''' "already linked".
        ''' </summary>
        Private ReadOnly _kontaktListItemsByEmailAddress As New Dictionary(Of String, CustomListItem)

        ''' <summary>
        ''' Validates the current document, checks that the assigned user or group may access the
        ''' target folder, then saves or adds. When something was stored and auto-refresh is on, it
        ''' re-runs the current list query. Failures before that refresh propagate to the caller.
        ''' </summary>
        Public Async Function Save() As Task(Of SaveResult)
            Dim result As SaveResult = Nothing
            Me.CurrentDocument.ValidateObject()
            'Prüfen, ob der zuständige User oder die Gruppe Zugriff auf den Ordner hat.
            If (Not String.IsNullOrEmpty(Me.CurrentDocument.AssignedTo)) AndAlso (Me.CurrentDocument.FolderItem IsNot Nothing) Then
                ' IsBusy is reset in Finally so that a failed permission check does not leave the
                ' dialog busy.
                Try
                    Me.IsBusy = True
                    Dim userItem = Me.CurrentDocument.AssignedToUserItem
                    ' A negative permission throws before anything is saved. The message names
                    ' either the user or the group, depending on the item type.
                    Dim permission = Await Caching.Cache.GetUserPermissionAsync(Me.ListViewModel.WebApiClient, userItem.DisplayName, Me.CurrentDocument.FolderItem.Id)
                    If (Not permission) Then
                        If userItem.ItemType = UserItemType.User Then
                            Throw New MIVETIAException($"Speichern nicht möglich, da der zuständige Benutzer '{userItem.DisplayName}' keinen Zugriff auf den Container '{Me.CurrentDocument.FolderItem.Name}' hat.")
                        Else
                            Throw New MIVETIAException($"Speichern nicht möglich, da die zuständige Benutzergruppe '{userItem.DisplayName}' keinen Zugriff auf den Container '{Me.CurrentDocument.FolderItem.Name}' hat.")
                        End If
                    End If
                Finally
                    Me.IsBusy = False
                End Try
            End If
            ' Reset here and set only by the paths that actually stored a document, so a cancelled
            ' save triggers no refresh.
            Me.RefreshDocumentListItems = False
            Try
                Me.IsBusy = True
                'Bestehendes Dokument speichern.
                If Me.CurrentDocument.Id > 0 Then
                    ' An Id greater than 0 marks a document that already exists in the library.
                    ' New documents have not been assigned a positive Id yet.
                    result = Await SaveExistingDocument()
                Else
                    'Neue Dokumente hinzufügen.
                    If (Me.PropertiesOption = PropertiesOption.AllDocuments) AndAlso (Me.FilesToAdd.Count > 0) Then
                        ' AllDocuments applies the current properties to the rest of the queue in
                        ' one go. It is used only when other files are still waiting, otherwise
                        ' the single-file path runs.
                        result = Await AddMultipleFiles()
                    Else
                        result = Await AddSingleFile()
                    End If
                End If
            Finally
                Me.IsBusy = False
                ResetBusyText()
            End Try
            ' Refresh errors do not change the returned result. Validation errors are swallowed,
            ' and other errors are only shown.
            If Me.AutoRefreshDocumentListItems AndAlso Me.RefreshDocumentListItems Then
                Try
                    Me.IsBusy = True
                    Await Me.ListViewModel.ExecuteQueryAsync(Me.ListViewModel.CurrentQueryType)
                    Me.IsBusy = False
                Catch ex As ValidationException
                    Me.IsBusy = False
                Catch ex As Exception
                    Me.IsBusy = False
                    Me.ListViewModel.MessageService.ShowException(ex)
                End Try
            End If
            Return result
        End Function

        Private Async Function SaveExistingDocument() As Task(Of SaveResult)
            ' The duplicate check runs only when the name or the folder changed, since an
            ' unchanged document would otherwise match itself.
            If Me.CurrentDocument.NameOrFolderChanged() Then
                Dim checkUniqueResult = Await CheckUniqueDocumentNameAsync(False)
                If Not checkUniqueResult.Value Then
                    Return New SaveResult(False)
                End If
            End If
            Try
                Await Me.CurrentDocument.ExecuteUpdateAsync()
            Catch ex As ServerException
                ' Two server error types are mapped to readable messages: a version conflict,
                ' meaning the item changed in the meantime, and a general server exception, whose
                ' text is appended. Any other server error is rethrown unchanged.
                If ex.ServerErrorTypeName.Equals("Microsoft.SharePoint.Client.VersionConflictException", StringComparison.InvariantCultureIgnoreCase) Then
                    Throw New MIVETIAException("Speichern nicht möglich, da die Daten in der Zwischenzeit verändert wurden.")
                Else
                    If ex.ServerErrorTypeName.Equals("Microsoft.SharePoint.SPException", StringComparison.InvariantCultureIgnoreCase) Then
                        Throw New MIVETIAException($"Speichern nicht möglich. {Environment.NewLine}{Environment.NewLine}Systemmeldung: {ex.Message}")
                    Else
                        Throw
                    End If
                End If
            End Try
            ' EndEdit runs only after a successful update. On failure the edit stays open, and
            ' OnDisposing can still cancel it.
            Me.CurrentDocument.EndEdit()
            Me.ListViewModel.RaiseDocumentsChanged(DocumentsChangedAction.Modified, Me.CurrentDocument)
            Me.RefreshDocumentListItems = True
            Return New SaveResult(True)
        End Function

        ''' <summary>
        ''' Saves the current document, then either advances to the next queued file and returns
        ''' Completed = False so the dialog stays open for it, or returns Completed = True when the
        ''' queue is empty.
        ''' </summary>
        Private Async Function AddSingleFile() As Task(Of SaveResult)
            Me.BusyText = GetBusyTextUpload()
            Dim checkUniqueResult As Boolean? = Await CheckUniqueDocumentNameAsync(True)
            ' Nothing means the user pressed Cancel in the rename prompt. The same document stays
            ' open for editing and nothing is saved.
            If Not checkUniqueResult.HasValue Then
                Return New SaveResult(False)
            End If
            ' False here means the user refused the rename. The file is skipped without saving,
            ' and the code goes on to the next queued file.
            If checkUniqueResult.HasValue AndAlso checkUniqueResult.Value Then
                Await Me.CurrentDocument.ExecuteUpdateAsync()
                Await UpdateKontaktEmailAddress()
                Me.ListViewModel.RaiseDocumentsChanged(DocumentsChangedAction.Added, Me.CurrentDocument)
                Me.RefreshDocumentListItems = True
                Try
                    DeleteSourceFile()
                Catch ex As Exception
                    ' The document is already stored at this point, so a failed delete of the
                    ' original is only reported and does not undo the save.
                    Me.ListViewModel.MessageService.ShowErrorMessageBox(GetDeleteSourceFileExceptionText(ex))
                End Try
            End If
            ' Each pass removes one entry in CreateNewDocumentAsync before anything can throw. A
            ' failing source is therefore shown and skipped, and the loop tries the next one until
            ' one succeeds or the queue is empty.
            While Me.FilesToAdd.Count > 0
                '"Neues" Dokument erstellen
                Try
                    If Me.PropertiesOption = PropertiesOption.CopyProperties Then
                        ' CopyProperties carries the just-saved document's values over to the next
                        ' one, but without the document date.
                        Await CreateNewDocumentAsync(Me.CurrentDocument, False)
                    Else
                        Await CreateNewDocumentAsync(Nothing, False)
                    End If
                    Return New SaveResult(False)
                Catch ex As Exception
                    Me.ListViewModel.MessageService.ShowException(ex)
                End Try
            End While
            Return New SaveResult(True)
        End Function

        ''' <summary>
        ''' Saves the current document, then creates, checks and saves every remaining queued source
        ''' using the current document's properties as the template. Errors are collected per file
        ''' in result.Infos and never abort the batch.
        ''' </summary>
        Private Async Function AddMultipleFiles() As Task(Of SaveResult)
            Dim result As SaveResult
            ' Column flags for the report: attachment imports show the file name and the e-mail
            ' columns, whole e-mails show only the e-mail column, and files show only the file
            ' name.
            If IsEmailImport Then
                If Me.EmailViewModel.AddOption = EmailAddOption.AddAttachements Then
                    result = New SaveResult(True, True, True)
                Else
                    result = New SaveResult(True, False, True)
                End If
            Else
                result = New SaveResult(True)
            End If
            ' Captured once before the loop. Later iterations replace CurrentDocument, but they
            ' always copy from this first document.
            Dim template = Me.CurrentDocument
            Dim createDocument As Boolean = False
            Dim addedDocuments As New List(Of DocumentItem)
            ' The first pass saves the document that is already current. Every later pass first
            ' builds the next one from the queue, and the loop leaves only when the queue is
            ' empty.
            Do
                If createDocument Then
                    If Me.FilesToAdd.Count = 0 Then
                        Exit Do
                    End If
                    Try
                        ' The date is copied too here, unlike in AddSingleFile.
                        Await CreateNewDocumentAsync(template, True)
                        Me.BusyText = GetBusyTextUpload()
                    Catch ex As Exception
                        result.Infos.Add(New SaveResultInfoItem(Me.CurrentSourceFile, ex.Message))
                        ' createDocument is already True, so the next pass moves on to the
                        ' following queue entry.
                        Continue Do
                    End Try
                Else
                    Me.BusyText = GetBusyTextUpload()
                End If
                ' Tells a failure after the upload, which can only come from DeleteSourceFile,
                ' apart from a failure of the upload itself.
                Dim documentSaved As Boolean = False
                Try
                    Dim checkUniqueResult = Await CheckUniqueDocumentNameAsync(False)
                    If checkUniqueResult.Value Then
                        Await Me.CurrentDocument.ExecuteUpdateAsync()
                        Await UpdateKontaktEmailAddress()
                        addedDocuments.Add(Me.CurrentDocument)
                        documentSaved = True
                        Me.RefreshDocumentListItems = True
                        DeleteSourceFile()
                    Else
                        result.Infos.Add(New SaveResultInfoItem(Me.CurrentSourceFile, "Abbruch durch Benutzer."))
                    End If
                Catch ex As Exception
                    If documentSaved Then
                        result.Infos.Add(New SaveResultInfoItem(Me.CurrentSourceFile, GetDeleteSourceFileExceptionText(ex)))
                    Else
                        result.Infos.Add(New SaveResultInfoItem(Me.CurrentSourceFile, ex.Message))
                    End If
                End Try
                createDocument = True
            Loop
            ' Raised once for the whole batch with every document that was stored. It is also
            ' raised when that list is empty.
            Me.ListViewModel.RaiseDocumentsChanged(DocumentsChangedAction.Added, addedDocuments)
            Return result
        End Function

        ''' <summary>
        ''' Fire-and-forget wrapper for the constructor, which cannot await. It creates the first
        ''' document without a template.
        ''' </summary>
        Private Async Sub CreateNewDocument()
            Try
                Await CreateNewDocumentAsync(Nothing, False)
            Catch ex As Exception
                Me.ListViewModel.MessageService.ShowException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Takes the next queue entry and makes it the current document. Without a template it
        ''' pre-fills links from the list's current selection; with a template it copies the
        ''' template's properties. The queue must not be empty when this is called.
        ''' </summary>
        Private Async Function CreateNewDocumentAsync(templateDocument As DocumentItem, includeDocumentDate As Boolean) As Task
            ' The entry is dequeued before anything else can fail, so callers that catch an
            ' exception here move on to the next entry.
            Me.CurrentSourceFile = Me.FilesToAdd.First
            Me.CurrentFileIndex += 1
            Me.FilesToAdd.RemoveAt(0)
            Dim customDialogTitle As String
            If Me.IsEmailImport AndAlso (Me.EmailViewModel.AddOption = EmailAddOption.AddEmail) Then
                customDialogTitle = "E-Mail hinzufügen"
            Else
                customDialogTitle = "Datei hinzufügen"
            End If
            ' For example, the second of five files gives "Datei hinzufügen: Datei 2 von 5". A
            ' single file shows the plain title.
            If Me.TotalFilesCount > 1 Then
                Me.DialogTitle = $"{customDialogTitle}: Datei {CurrentFileIndex + 1} von {Me.TotalFilesCount}"
            Else
                Me.DialogTitle = customDialogTitle
            End If
            ' E-mail sources are first written to a temporary file named from the creation item's
            ' UniqueId, and the document content is then loaded from that file.
            If Me.IsEmailImport Then
                Dim documentCreationItem As EmailDocumentCreationItem
                Dim filePath As String
                If Me.CurrentSourceFile.AttachementItem IsNot Nothing Then
                    'Attachement
                    documentCreationItem = New EmailDocumentCreationItem(Me.CurrentSourceFile.AttachementItem.DisplayName, Me.CurrentSourceFile.EmailItem.EmailDateTime, False, True)
                    filePath = DocumentCache.GetDocumentTempFileName(documentCreationItem.UniqueId)
                    Me.CurrentSourceFile.AttachementItem.Save(filePath)
                Else
                    'Email
                    documentCreationItem = New EmailDocumentCreationItem(Me.CurrentSourceFile.EmailItem.Subject, Me.CurrentSourceFile.EmailItem.EmailDateTime, False, False)
                    ' A whole e-mail is stored with a ".msg" extension in place of whatever the
                    ' temporary name carries.
                    filePath = Path.ChangeExtension(DocumentCache.GetDocumentTempFileName(documentCreationItem.UniqueId), ".msg")
                    Me.CurrentSourceFile.EmailItem.Save(filePath)
                End If
                documentCreationItem.LoadContentFromFile(filePath)
                Me.CurrentDocument = Me.ListViewModel.DocumentLibrary.CreateDocument(documentCreationItem)
            ElseIf Me.CurrentSourceFile.EmailDataItem IsNot Nothing Then
                Dim documentCreationItem = New EmailDocumentCreationItem(Me.CurrentSourceFile.EmailDataItem.FileName, Me.CurrentSourceFile.EmailDataItem.EmailDateTime, False, True)
                Dim filePath As String = DocumentCache.GetDocumentTempFileName(documentCreationItem.UniqueId)
                Await FileHelper.WriteAllBytesAsync(filePath, Me.CurrentSourceFile.EmailDataItem.Content)
                documentCreationItem.LoadContentFromFile(filePath)
                Me.CurrentDocument = Me.ListViewModel.DocumentLibrary.CreateDocument(documentCreationItem)
            Else
                ' Plain files are created straight from their original path.
                Me.CurrentDocument = Me.ListViewModel.DocumentLibrary.CreateDocument(Me.CurrentSourceFile.Path, False)
            End If
            ' With a template, copied contacts are replaced by the contact found for the source's
            ' e-mail address, when there is one.
            If (templateDocument IsNot Nothing) Then
                DocumentItem.CopyProperties(templateDocument, Me.CurrentDocument, includeDocumentDate)
                If (Not String.IsNullOrEmpty(Me.CurrentSourceFile.EmailAddress)) Then
                    Await AddKontaktByEmailAddressAsync(True)
                End If
            Else
                ' A contact selected in the list takes priority, and no e-mail address lookup
                ' happens in that case.
                If (Me.ListViewModel.CurrentKontaktListItem IsNot Nothing) Then
                    Me.CurrentDocument.AddKontakt(Me.ListViewModel.CurrentKontaktListItem)
                Else
                    'Nach Kontakt mit der entsprechenden Emailadresse suchen.
                    If (Not String.IsNullOrEmpty(Me.CurrentSourceFile.EmailAddress)) Then
                        Await AddKontaktByEmailAddressAsync(False)
                    End If
                End If
                If (Me.ListViewModel.CurrentProduktListItem IsNot Nothing) Then
                    Me.CurrentDocument.AddProdukt(Me.ListViewModel.CurrentProduktListItem)
                End If
                If (Me.ListViewModel.CurrentBelegListItem IsNot Nothing) Then
                    Me.CurrentDocument.AddBeleg(Me.ListViewModel.CurrentBelegListItem)
                End If
            End If
        End Function

        ''' <summary>
        ''' Finds the contact for the current source's e-mail address, from the cache or from the
        ''' data service, which may create the list item. The contact is added to the current
        ''' document. Errors are shown, not rethrown.
        ''' </summary>
        Private Async Function AddKontaktByEmailAddressAsync(overwriteExistingKontaktItems As Boolean) As Task
            Dim previousIsBusy = Me.IsBusy
            Try
                Me.IsBusy = True
                Dim kontaktListItem As CustomListItem = Nothing
                ' The address is non-empty here, because both callers check it before calling.
                Dim emailAddress = Me.CurrentSourceFile.EmailAddress
                'Bereits anhand der Email-Adresse ermittelt.
                If _kontaktListItemsByEmailAddress.ContainsKey(emailAddress) Then
                    kontaktListItem = _kontaktListItemsByEmailAddress(emailAddress)
                Else
                    Dim kontaktInfo = Await Me.ListViewModel.DataService.GetKontaktInfoByEmailAddressAsync(emailAddress)
                    ' No known contact: nothing is cached, so a later source with the same address
                    ' queries again.
                    If kontaktInfo Is Nothing Then
                        Exit Function
                    End If
                    kontaktListItem = Await Me.ListViewModel.KontaktLibrary.GetOrCreateListItemAsync(kontaktInfo)
                    _kontaktListItemsByEmailAddress.Add(emailAddress, kontaktListItem)
                End If
                ' Used for template copies, so the e-mail's contact replaces the contacts taken
                ' from the template.
                If (overwriteExistingKontaktItems) AndAlso Me.CurrentDocument.KontaktReferenceValues.Count > 0 Then
                    Me.CurrentDocument.KontaktReferenceValues.Clear()
                End If
                Me.CurrentDocument.AddKontakt(kontaktListItem)
            Catch ex As Exception
                Me.IsBusy = False
                Me.ListViewModel.MessageService.ShowException(ex)
            Finally
                ' Restores the caller's busy state, so calls made during Save do not end the busy
                ' indicator too early.
                Me.IsBusy = previousIsBusy
            End Try
        End Function

        ''' <summary>
        ''' After a save, stores the source's e-mail address on the document's contact. This runs
        ''' only when the address was not already resolved to a contact and the document has exactly
        ''' one contact, so the contact it belongs to is unambiguous.
        ''' </summary>
        Private Async Function UpdateKontaktEmailAddress() As Task
            If String.IsNullOrEmpty(Me.CurrentSourceFile.EmailAddress) OrElse (_kontaktListItemsByEmailAddress.ContainsKey(Me.CurrentSourceFile.EmailAddress)) OrElse (Not Me.CurrentDocument.KontaktReferenceValues.Count = 1) Then
                Exit Function
            End If
            ' Single is safe here, because the guard above requires exactly one reference.
            Dim kontaktInfo = Await Me.ListViewModel.KontaktLibrary.GetKontaktInfoAsync(Me.CurrentDocument.KontaktReferenceValues.Single)
            Await Me.ListViewModel.DataService.UpdateKontaktEmailAddressAsync(kontaktInfo, Me.CurrentSourceFile.EmailAddress)
        End Function

        ''' <summary>
        ''' Returns True when the name is free or the user accepts the proposed unique name, False
        ''' when the user refuses, and Nothing on Cancel. Cancel is only offered when
        ''' showCancelButton is True.
        ''' </summary>
        Private Async Function CheckUniqueDocumentNameAsync(showCancelButton As Boolean) As Task(Of Boolean?)
            'Dateien mit eindeutigem Namen hochladen.
            Dim fileExists = Await Me.CurrentDocument.FileExistsAsync()
            Dim result As Boolean?
            If fileExists Then
                Dim newName = Await Me.CurrentDocument.GetNextUniqueName()
                Dim message = $"'{Me.CurrentDocument.Name}' ist bereits vorhanden. Möchten Sie '{Me.CurrentDocument.Name}' in '{newName}' umbenennen?"
                If showCancelButton Then
                    result = Me.ListViewModel.MessageService.ShowYesNoCancelMessageBox($"{message}{Environment.NewLine}Abbrechen = Eigenschaften öffnen{Environment.NewLine}Nein = Dokument wird nicht gespeichert")
                Else
                    result = Me.ListViewModel.MessageService.ShowYesNoMessageBox(message)
                End If
                ' The rename is applied here, before the caller uploads.
                If result.HasValue AndAlso result.Value Then
                    Me.CurrentDocument.Name = newName
                End If
            Else
                result = True
            End If
            Return result
        End Function

        ''' <summary>
        ''' Runs only when the user chose to delete originals. E-mail data items are never deleted;
        ''' attachments delete their e-mail only with the last selected attachment; files are
        ''' deleted only if they still exist.
        ''' </summary>
        Private Sub DeleteSourceFile()
            If (Me.DeleteSourceFileIsChecked) AndAlso (Me.CurrentSourceFile IsNot Nothing) AndAlso (Me.CurrentSourceFile.EmailDataItem Is Nothing) Then
                If Me.IsEmailImport Then
                    If Me.CurrentSourceFile.AttachementItem IsNot Nothing Then
                        If Me.CurrentSourceFile.IsLastAttachement Then
                            Me.CurrentSourceFile.EmailItem.Delete()
                        End If
                    Else
                        Me.CurrentSourceFile.EmailItem.Delete()
                    End If
                Else
                    If System.IO.File.Exists(Me.CurrentSourceFile.Path) Then
                        System.IO.File.Delete(Me.CurrentSourceFile.Path)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The wording depends on the import kind: e-mail imports name the subject, file imports
        ''' name the path.
        ''' </summary>
        Private Function GetDeleteSourceFileExceptionText(ex As Exception) As String
            If Me.IsEmailImport Then
                Return $"Fehler beim Löschen der Original-Email '{Me.CurrentSourceFile.EmailItem.Subject}': {ex.Message}"
            Else
                Return $"Fehler beim Löschen des Original-Dokuments '{Me.CurrentSourceFile.Path}': {ex.Message}"
            End If
        End Function

        ''' <summary>
        ''' Rolls back unsaved property edits when the dialog closes without a successful save,
        ''' since EndEdit would otherwise have closed the edit.
        ''' </summary>
        Protected Overrides Sub OnDisposing()
            MyBase.OnDisposing()
            If CurrentDocument IsNot Nothing AndAlso (CurrentDocument.EditInProgress()) Then
                CurrentDocument.CancelEdit()
            End If
        End Sub

    End Class

End Namespace
