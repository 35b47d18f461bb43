' View model behind a document list: it turns toolbar, menu, double-click and drag-and-drop
' actions into commands and calls on the shared DocumentListViewModel passed to the constructor.
' Most actions end in a modal dialog opened through UIFunction.ShowDialog, sized from the control
' size last given to RefreshUserControlSize, so that method must run before any such dialog opens.
' Every command handler catches its own exceptions and shows them through
' UIFunction.ShowException. Opening contact or product master data is left to callbacks the host
' assigns to the two delegate properties.
Imports System.Windows.Input
Imports Microsoft.Win32
Imports MIVETIA.MaxxClient.Document
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Email.OutlookDataObject

Namespace ViewModel.Document

    Public Class ListViewModel
        Inherits ListViewModelBase

#Region "Ereignisse"

        Public Event BeforeAktualisierenEvent As EventHandler(Of EventArgs)

#End Region

#Region "Konstruktor"

        ''' <summary>
        ''' Connects each command to its private handler and sets the backing field of the read-only
        ''' AutoPaging property, which works on the same DocumentListViewModel as the base class.
        ''' </summary>
        Public Sub New(documentListViewModel As DocumentListViewModel, Boxx As Boolean)
            MyBase.New(DocumentListViewModel, Boxx)
            RefreshCommand = New Command(AddressOf RefreshDelegate)
            RemoveCommand = New Command(AddressOf RemoveDelegate)
            AddFileCommand = New Command(AddressOf AddFileDelegate)
            AddMailCommand = New Command(AddressOf AddMailDelegate)
            PropertyCommand = New Command(AddressOf PropertyDelegate)
            OpenCommand = New Command(AddressOf OpenDelegate)
            DownloadCommand = New Command(AddressOf DownloadDelegate)
            GridSettingsCommand = New Command(AddressOf GridSettingDelegate)
            MouseDoubleClickCommand = New Command(Of MouseButtonEventArgs)(AddressOf MouseDoubleClickDelegate)
            BoxxSettingsCommand = New Command(AddressOf BoxxSettingDelegate)
            ShowKontaktstammdatenCommand = New Command(AddressOf KontaktStammdatenDelegate)
            ShowProduktStammdatenCommand = New Command(AddressOf ProduktStammdatenDelegate)
            GelesenCommand = New Command(AddressOf GelesenDelegate)
            UngelesenCommand = New Command(AddressOf UngelesenDelegate)
            ErledigtCommand = New Command(AddressOf ErledigtDelegate)
            ShowSyncLogCommand = New Command(AddressOf ShowSyncLog)
            _AutoPaging = New DocumentListAutoPaging(documentListViewModel)
        End Sub

#End Region

#Region "Datenfelder"

        ''' <summary>
        ''' Last control size from RefreshUserControlSize; stays Nothing until that call, and
        ''' reading .Value while it is Nothing throws InvalidOperationException.
        ''' </summary>
        Private _width As Double? = Nothing
        Private _height As Double? = Nothing

#End Region

#Region "Öffentliche Methoden"

        Private Sub GridSettingDelegate()

            Try

                ' Reads ClientSettings by reflection, so any DocumentListViewModel type with that
                ' property works; if the property is missing, GetProperty returns Nothing and the
                ' following call throws, which the Catch below shows.
                Dim ClientSettings = DocumentListViewModel.GetType().GetProperty("ClientSettings").GetValue(DocumentListViewModel)

                UIFunction.ShowDialog(New GridSettingViewModel(CType(ClientSettings, IClientSettings).GridSetting), "Spalten wählen")

            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub


        Private Sub BoxxSettingDelegate()

            Try

                ' Throws instead of opening the dialog so the user sees a clear message when no
                ' Boxx object is available.
                If DocumentListViewModel.Boxx Is Nothing Then
                    Throw New InvalidOperationException("Maxx boxx is not initialized.")
                End If

                UIFunction.ShowDialog(New MaxxBoxxSettingViewModel(DocumentListViewModel.Boxx), "Optionen")

            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub


        ''' <summary>
        ''' Builds the path from NameOf, which keeps only the last member name, so the result is the
        ''' literal "DocumentProperties.DialogTitle"; the dialogs pass it with an empty title
        ''' string.
        ''' </summary>
        Protected Function GetBindingPathEigenschaftenDialog(ViewModel As PropertiesViewModel) As String
            Return String.Format("{0}.{1}", NameOf(ViewModel.DocumentProperties), NameOf(ViewModel.DocumentProperties.DialogTitle))
        End Function

        Private Sub PropertyDelegate()

            Try
                ' In single-selection mode the current SelectedDocument is used; otherwise
                ' HasOneSelectedDocument must be true, so a selection of several or no documents
                ' opens nothing.
                If DocumentListViewModel.SelectionMode = SelectionMode.Single Then
                    If Not DocumentListViewModel.SelectedDocument Is Nothing Then
                        OpenProperties(DocumentListViewModel.SelectedDocument)
                    End If
                ElseIf DocumentListViewModel.HasOneSelectedDocument Then
                    OpenProperties(DocumentListViewModel.SelectedDocuments.First())
                End If
            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub

        Private Sub OpenProperties(Document As DocumentItem)

            Dim DocumentPropertiesViewModel = DocumentListViewModel.CreateDocumentPropertiesViewModel(Document)
            Dim PropertiesViewModel = New PropertiesViewModel(DocumentPropertiesViewModel, DocumentListViewModel, ListMainViewModel.MainWindow)

            ' The dialog is 100 units smaller than the control in each direction, for example a
            ' 1000 x 700 control gives a 900 x 600 dialog, and the main window is its owner.
            UIFunction.ShowDialog(PropertiesViewModel, String.Empty, False, GetBindingPathEigenschaftenDialog(PropertiesViewModel), _width.Value - 100, _height.Value - 100, , ListMainViewModel.MainWindow)

        End Sub

        Private Sub ShowSyncLog()
            ' The sync log dialog has a fixed 1200 x 800 size and, unlike the others, does not use
            ' the stored control size.
            UIFunction.ShowDialog(DocumentListViewModel.CreateSyncLogViewModel(), "Synchronisierungsprobleme", 1200, 800)
        End Sub

        Private Sub OpenDelegate()

            Try
                DocumentListViewModel.OpenSelectedDocument()
            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub

        ''' <summary>
        ''' The mouse arguments are ignored; a double-click does the same as the properties command,
        ''' including its selection rules.
        ''' </summary>
        Private Sub MouseDoubleClickDelegate(e As MouseButtonEventArgs)
            PropertyCommand.Execute(Nothing)
        End Sub

        ''' <summary>
        ''' Call from the view whenever its size changes; the stored values size every properties
        ''' and e-mail dialog.
        ''' </summary>
        Public Sub RefreshUserControlSize(Width As Double, Height As Double)

            _width = Width
            _height = Height

        End Sub

#End Region

#Region "Überschriebene Methoden"

        ''' <summary>
        ''' Adds nothing to the base cleanup.
        ''' </summary>
        Protected Overrides Sub OnDisposing()
            MyBase.OnDisposing()
        End Sub

#End Region

#Region "Öffentliche Eigenschaften"

        ''' <summary>
        ''' Set by the host; when it is Nothing, the contact command shows an error instead of
        ''' opening anything.
        ''' </summary>
        Public Property ShowKontaktStammdatenDelegate As ShowKontaktStammdaten

        Delegate Sub ShowKontaktStammdaten(id As Integer)

        ''' <summary>
        ''' Set by the host; when it is Nothing, the product command shows an error instead of
        ''' opening anything.
        ''' </summary>
        Public Property ShowProduktStammdatenDelegate As ShowProduktStammdaten

        Delegate Sub ShowProduktStammdaten(id As Integer)

        Public ReadOnly Property AutoPaging As DocumentListAutoPaging

#End Region

#Region "Befehle"

        ''' <summary>
        ''' Async Sub cannot be awaited by the command, so every failure must be caught here or it
        ''' would escape to the synchronization context.
        ''' </summary>
        Private Async Sub RefreshDelegate()

            Try
                ' Raised before the query starts, so subscribers can update their state before the
                ' list is reloaded.
                RaiseEvent BeforeAktualisierenEvent(Me, EventArgs.Empty)

                Await DocumentListViewModel.ExecuteQueryAsync()

            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub

        Public Property RefreshCommand As Command
        Public Property RemoveCommand As Command
        Public Property AddFileCommand As Command
        Public Property AddMailCommand As Command
        Public Property PropertyCommand As Command
        Public Property OpenCommand As Command
        Public Property DownloadCommand As Command
        Public Property GridSettingsCommand As Command
        Public Property MouseDoubleClickCommand As Command(Of MouseButtonEventArgs)
        Public Property BoxxSettingsCommand As Command
        Public Property ShowKontaktstammdatenCommand As Command
        Public Property ShowProduktStammdatenCommand As Command
        Public Property GelesenCommand As Command
        Public Property UngelesenCommand As Command
        Public Property ErledigtCommand As Command

        Public Property ShowSyncLogCommand As Command

        ''' <summary>
        ''' Deleting, and anything tied to it, is done by
        ''' DocumentListViewModel.DeleteSelectedDocumentsAsync for the current selection.
        ''' </summary>
        Private Async Sub RemoveDelegate()

            Try
                Await DocumentListViewModel.DeleteSelectedDocumentsAsync()
            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub


#End Region

        ''' <summary>
        ''' Entry point for e-mail items dropped on the list; builds a properties view model from
        ''' them and shows it in a dialog with no owner.
        ''' </summary>
        Public Async Function AddEmailItemsFromDrop(items As IEnumerable(Of EmailDataItem)) As Task


            Try

                ' Stops early on an empty drop so no empty properties dialog is created.
                If items.Count = 0 Then
                    Exit Function
                End If

                Dim DocumentPropertiesViewModel = Await DocumentListViewModel.CreateDocumentPropertiesViewModelAsync(items)
                Dim PropertiesViewModel = New PropertiesViewModel(DocumentPropertiesViewModel, DocumentListViewModel, ListMainViewModel.MainWindow)

                'und ShowDialog ohne Owner!
                UIFunction.ShowDialog(PropertiesViewModel, String.Empty, False, GetBindingPathEigenschaftenDialog(PropertiesViewModel), _width.Value - 100, _height.Value - 100, Nothing)

            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Function


        ''' <summary>
        ''' Entry point for files dropped on the list; shares OpenPropertiesView with the file
        ''' picker, only adding error display.
        ''' </summary>
        Public Async Function AddFilesFromDrop(FileNames() As String) As Task

            Try

                Await OpenPropertiesView(FileNames)

            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Function


        ''' <summary>
        ''' Errors are not caught here; both callers wrap the call in their own Try.
        ''' </summary>
        Private Async Function OpenPropertiesView(FilesNames() As String) As Task

            Dim DocumentPropertiesViewModel = Await DocumentListViewModel.CreateDocumentPropertiesViewModelAsync(FilesNames)
            Dim PropertiesViewModel = New PropertiesViewModel(DocumentPropertiesViewModel, DocumentListViewModel, ListMainViewModel.MainWindow)

            UIFunction.ShowDialog(PropertiesViewModel, String.Empty, False, GetBindingPathEigenschaftenDialog(PropertiesViewModel), _width.Value - 100, _height.Value - 100, , ListMainViewModel.MainWindow)

        End Function

        Private Async Sub AddFileDelegate()
            Try
                ' Multiselect lets several files go into a single properties dialog.
                Dim OpenFileDialog As New OpenFileDialog With {.Multiselect = True}
                ' ShowDialog returns a nullable Boolean; a cancelled or closed picker gives False
                ' or Nothing, and the If then skips the properties dialog.
                If OpenFileDialog.ShowDialog Then
                    Await OpenPropertiesView(OpenFileDialog.FileNames)
                End If

            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub

        Private Async Sub AddMailDelegate()

            Try
                ' The e-mail picker gets the message service and user settings from
                ' DocumentListViewModel.
                Dim mailViewModel = New EmailViewModel(DocumentListViewModel.MessageService, DocumentListViewModel.DataService.UserSettings)

                ' The properties dialog opens only when the e-mail picker returns True; its owner
                ' is the main window and its size follows the same minus-100 rule.
                If UIFunction.ShowDialog(mailViewModel, "E-Mail auswählen", False, String.Empty, _width.Value - 100, _height.Value - 100, Nothing, ListMainViewModel.MainWindow) Then
                    Dim DocumentPropertiesViewModel = Await DocumentListViewModel.CreateDocumentPropertiesViewModelAsync(mailViewModel)
                    Dim PropertiesViewModel = New PropertiesViewModel(DocumentPropertiesViewModel, DocumentListViewModel, ListMainViewModel.MainWindow)

                    UIFunction.ShowDialog(PropertiesViewModel, String.Empty, False, GetBindingPathEigenschaftenDialog(PropertiesViewModel), _width.Value - 100, _height.Value - 100, , ListMainViewModel.MainWindow)

                End If

            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Which documents and where they go is decided by
        ''' DocumentListViewModel.DownloadSelectedDocumentsAsync.
        ''' </summary>
        Private Async Sub DownloadDelegate()

            Try
                Await DocumentListViewModel.DownloadSelectedDocumentsAsync()
            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub


        Private Async Sub GelesenDelegate()

            Try
                ' Passes False together with every selected document to SetDocumentReadStatesAsync
                ' on Boxx.
                Await DocumentListViewModel.Boxx.SetDocumentReadStatesAsync(False, DocumentListViewModel.SelectedDocuments)
            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub

        Private Async Sub UngelesenDelegate()

            Try
                ' Passes True together with every selected document to SetDocumentReadStatesAsync
                ' on Boxx.
                Await DocumentListViewModel.Boxx.SetDocumentReadStatesAsync(True, DocumentListViewModel.SelectedDocuments)
            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub

        Private Async Sub ErledigtDelegate()

            Try
                ' Sends all selected documents at once; a Boxx that is Nothing raises an exception
                ' that the Catch shows.
                Await DocumentListViewModel.Boxx.SetDocumentIsFinishedAsync(DocumentListViewModel.SelectedDocuments)
            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try

        End Sub
#Region "Kontaktstammdaten und Produktstammdaten öffnen"

        ''' <summary>
        ''' Looks up the contact from the command parameter and passes its non-zero FaktAdressenId
        ''' to the host callback.
        ''' </summary>
        Private Async Sub KontaktStammdatenDelegate()

            ' Checked outside the Try, so a missing parameter returns silently without busy state
            ' or a message.
            If ShowKontaktstammdatenCommand.Parameter Is Nothing Then
                Return
            End If

            Try

                If ShowKontaktStammdatenDelegate Is Nothing Then
                    Throw New MIVETIAException("Aufruf der Kontaktstammdaten diesem Programm nicht möglich.")
                End If
                DocumentListViewModel.IsBusy = True
                DocumentListViewModel.BusyText = "Bitte warten, der ausgewählte Kontakt wird gelesen."

                Dim kontaktInfo = Await DocumentListViewModel.KontaktLibrary.GetKontaktInfoAsync(ShowKontaktstammdatenCommand.Parameter)

                ' Only a present, non-zero FaktAdressenId can be opened; a null result, a missing
                ' id or 0 falls through to the info message.
                If Not kontaktInfo Is Nothing AndAlso kontaktInfo.FaktAdressenId.HasValue AndAlso kontaktInfo.FaktAdressenId.Value <> 0 Then
                    ' Busy state is cleared before the callback runs, so the list is not shown as
                    ' busy while the host opens its view.
                    DocumentListViewModel.IsBusy = False
                    ShowKontaktStammdatenDelegate.Invoke(kontaktInfo.FaktAdressenId.Value)
                    Return
                End If

                DocumentListViewModel.IsBusy = False
                UIFunction.ShowMessageBoxInfo("Öffnen nicht möglich, da der Kontakt aus worxx stammt.")

            Catch ex As Exception
                UIFunction.ShowException(ex)
            Finally
                ' Runs on every path, including the early Return, so busy text and flag are always
                ' reset even after an exception.
                DocumentListViewModel.ResetBusyText()
                DocumentListViewModel.IsBusy = False
            End Try


        End Sub

        ''' <summary>
        ''' Same flow as the contact command, but uses ProduktLibrary, FaktArtikelId and the product
        ''' callback.
        ''' </summary>
        Private Async Sub ProduktStammdatenDelegate()

            ' Without a parameter there is nothing to look up, so the command ends before any busy
            ' state is set.
            If ShowProduktStammdatenCommand.Parameter Is Nothing Then
                Return
            End If

            Try

                If ShowProduktStammdatenDelegate Is Nothing Then
                    Throw New MIVETIAException("Abruf der Produktstammdaten in diesem Progamm nicht möglich.")
                End If

                DocumentListViewModel.IsBusy = True
                DocumentListViewModel.BusyText = "Bitte warten, das ausgewählte Produkt wird gelesen."

                Dim produktInfo = Await DocumentListViewModel.ProduktLibrary.GetProduktInfoAsync(ShowProduktStammdatenCommand.Parameter)

                ' A null result, a missing FaktArtikelId or a value of 0 leads to the info message
                ' instead of the callback.
                If Not produktInfo Is Nothing AndAlso produktInfo.FaktArtikelId.HasValue AndAlso produktInfo.FaktArtikelId.Value <> 0 Then
                    DocumentListViewModel.IsBusy = False
                    ShowProduktStammdatenDelegate.Invoke(produktInfo.FaktArtikelId.Value)
                    Return
                End If

                DocumentListViewModel.IsBusy = False
                UIFunction.ShowMessageBoxInfo("Öffnen nicht möglich, da das Produkt aus worxx stammt.")

            Catch ex As Exception
                UIFunction.ShowException(ex)
            Finally
                ' Resets busy text and flag after success, early return or exception.
                DocumentListViewModel.ResetBusyText()
                DocumentListViewModel.IsBusy = False
            End Try

        End Sub

#End Region

    End Class

End Namespace
