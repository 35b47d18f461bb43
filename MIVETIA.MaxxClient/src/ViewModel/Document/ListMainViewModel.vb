' Provides the base for list screens and the main list view model built on it. ListViewModelBase
' keeps the DocumentListViewModel and the Boxx flag, and lazily reads ClientSettings from it by
' reflection. ListMainViewModel creates the query, list and preview view models and routes the
' query's Enter refresh into the list's refresh command. It finishes setup in Init, either at once
' or when the document list reports InitializeCompleted. Disposal stores view settings, disposes
' the children, drops Boxx selections and unhooks the change handler.
Imports MIVETIA.MaxxClient.Document
Imports MIVETIA.MaxxClient.ToolbarService

Namespace ViewModel.Document
    Public MustInherit Class ListViewModelBase
        Inherits ViewModelBase
        Private _Boxx As Boolean

        Private _DocumentListViewModel As DocumentListViewModel


        Public Sub New(ByVal DocumentListViewModel As DocumentListViewModel, ByVal Boxx As Boolean)
            _DocumentListViewModel = DocumentListViewModel
            _Boxx = Boxx
        End Sub

        Public ReadOnly Property Boxx As Boolean
            Get
                Return _Boxx
            End Get
        End Property

        Public ReadOnly Property DocumentListViewModel As DocumentListViewModel
            Get
                Return _DocumentListViewModel
            End Get
        End Property

        Private _clientSettings As IClientSettings = Nothing

        Public ReadOnly Property ClientSettings As IClientSettings
            Get
                If _clientSettings Is Nothing Then
                    ' Reads a property named ClientSettings from the runtime type of
                    ' DocumentListViewModel. A Nothing result is not cached, so it is fetched
                    ' again on the next access.
                    _clientSettings = DirectCast(Me.DocumentListViewModel.GetType().GetProperty("ClientSettings").GetValue(Me.DocumentListViewModel), IClientSettings)
                End If

                Return _clientSettings
            End Get
        End Property

    End Class

    Public Class ListMainViewModel
        Inherits ListViewModelBase
        Public Sub New(ByVal DocumentListViewModel As DocumentListViewModel, ByVal Boxx As Boolean)
            MyBase.New(DocumentListViewModel, Boxx)
            InitViewModel()
        End Sub

        ''' <summary>
        ''' Unlike the other constructor, this one also sets the Shared MainWindow after
        ''' InitViewModel. The last instance constructed with a handle therefore sets it for all
        ''' instances.
        ''' </summary>
        Public Sub New(ByVal DocumentListViewModel As DocumentListViewModel, ByVal MainWindow As IntPtr, ByVal Boxx As Boolean)
            MyBase.New(DocumentListViewModel, Boxx)
            InitViewModel()
            ListMainViewModel.MainWindow = MainWindow
        End Sub

        Public Delegate Sub StoreViewSettings()

        Public Delegate Sub InitComplete()

        Public Delegate Sub DetachAtach()

        Public Property StoreViewSettingsDelegate As StoreViewSettings

        Private _initCompleteDelegate As InitComplete

        Private _initDone As Boolean

        Public Property InitCompleteDelegate As InitComplete
            Get
                Return _initCompleteDelegate
            End Get
            Set(value As InitComplete)
                _initCompleteDelegate = value
                ' Assigning after Init has finished invokes the callback at once, so a host that
                ' subscribes late is still notified; assigning earlier lets Init invoke it.
                If _initDone Then value?.Invoke()
            End Set
        End Property

        Public Property DetachAtachDelegate As DetachAtach

        Private Sub InitViewModel()

            _queryViewModel = New QueryViewModel(DocumentListViewModel, Boxx)
            _listViewModel = New ListViewModel(DocumentListViewModel, Boxx)
            _vorschauViewModel = New VorschauViewModel(DocumentListViewModel)

            ' Pressing Enter in the query pane refreshes the list by executing the list's
            ' RefreshCommand.
            _queryViewModel.RefreshListeEnter = AddressOf RefreshListeDelegate

            If Me.DocumentListViewModel.InitializeCompleted Then
                ' If initialization has already completed, this runs inside the constructor. No
                ' caller can have assigned InitCompleteDelegate yet, so that callback is
                ' raised when InitCompleteDelegate is assigned.
                Init()
            Else
                ' Init then waits for the InitializeCompleted notification; OnDisposing removes
                ' this handler again.
                AddHandler DocumentListViewModel.PropertyChanged, AddressOf DocumentListViewModelPropertyChangedDelegate
            End If

        End Sub

        Private Sub Init()

            '== Callback
            InitCompleteDelegate?.Invoke()

            ' Lets bindings re-read ClientSettings now that the document list is initialized; the
            ' getter fetches it lazily.
            OnPropertyChanged("ClientSettings")

            If Boxx Then
                ' Only Boxx screens get the properties head. It is built on the same
                ' ListViewModel, so its save reaches the Boxx current document.
                BoxxPropertiesViewModel = New BoxxPropertiesViewModel(_listViewModel)
                OnPropertyChanged("BoxxPropertiesViewModel")
            End If

            ' Set only after the callback, so the setter's immediate invoke applies to assignments
            ' made once Init has completed.
            _initDone = True
        End Sub

        Private Sub RefreshListeDelegate()
            _listViewModel.RefreshCommand.Execute(Nothing)
        End Sub

        Private Sub DocumentListViewModelPropertyChangedDelegate(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName.Equals("InitializeCompleted") Then Init()
        End Sub

        Protected Overrides Sub OnDisposing()
            ' StoreViewSettingsDelegate is invoked without a null check, so the host needs to
            ' assign it before disposing.
            StoreViewSettingsDelegate.Invoke()

            Me.ListViewModel.Dispose()
            Me.QueryViewModel.Dispose()
            Me.VorschauViewModel.Dispose()

            'Löschen des Boxx-Dokuments aus der Documentliste,
            'da Boxx-Dokumente nicht in einem anderen Fenster geöffnet werden können
            If Boxx Then RemoveSelectedDocument()

            ' Balances the AddHandler in InitViewModel; removing a handler that was never added
            ' has no effect on a .NET event.
            RemoveHandler DocumentListViewModel.PropertyChanged, AddressOf DocumentListViewModelPropertyChangedDelegate

            MyBase.OnDisposing()
        End Sub

        Public Sub RemoveSelectedDocument()
            ' Iterates a ToList copy, so removing documents cannot disturb the enumeration if
            ' SelectedDocuments is the collection being changed.
            For Each aItem In DocumentListViewModel.SelectedDocuments.ToList()
                DocumentListViewModel.RemoveSelectedDocument(aItem)
            Next
        End Sub

        Private Sub FilterSettingDelegate()
            Try
                UIFunction.ShowDialog(New FilterSettingViewModel(ClientSettings.FilterSetting), "Suchfelder wählen")

            Catch ex As Exception
                UIFunction.ShowException(ex)

            End Try

        End Sub

        Public Sub RefreshSize(ByVal Width As Double, ByVal Height As Double)
            Me.ListViewModel.RefreshUserControlSize(Width, Height)
        End Sub

        Private Sub OnDetachAtachDelegate()
            Try
                ' Without a host-provided delegate, the detach is refused with a shown error.
                ' Otherwise the selected documents are removed before the host's detach runs.
                If DetachAtachDelegate Is Nothing Then Throw New MIVETIAException("Detach/Atach bei diesem Fenster nicht möglich.")
                RemoveSelectedDocument()
                DetachAtachDelegate.Invoke()

            Catch ex As Exception
                UIFunction.ShowException(ex)

            End Try
        End Sub


        Private Sub OptionenDelegate()
            Try
                ' Options need the document list's Boxx; if it is Nothing, the error is shown
                ' instead of a dialog owned by the Shared MainWindow handle.
                If (DocumentListViewModel.Boxx Is Nothing) Then Throw New InvalidOperationException("Maxx boxx is not initialized.")
                UIFunction.ShowDialog(New MaxxBoxxSettingViewModel(DocumentListViewModel.Boxx), "Optionen", False, String.Empty, Nothing, Nothing, Nothing, MainWindow)

            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try
        End Sub


        Public Property BoxxPropertiesViewModel As BoxxPropertiesViewModel

        ''' <summary>
        ''' Shared across all instances; only the three-argument constructor sets it, and otherwise
        ''' it keeps its last value, IntPtr.Zero by default.
        ''' </summary>
        Public Shared Property MainWindow As IntPtr

        Dim _queryViewModel As QueryViewModel = Nothing
        Public ReadOnly Property QueryViewModel As QueryViewModel
            Get
                Return _queryViewModel
            End Get
        End Property

        Dim _listViewModel As ListViewModel = Nothing
        Public ReadOnly Property ListViewModel As ListViewModel
            Get
                Return _listViewModel
            End Get
        End Property

        Dim _vorschauViewModel As VorschauViewModel = Nothing
        Public ReadOnly Property VorschauViewModel As VorschauViewModel
            Get
                Return _vorschauViewModel
            End Get
        End Property

        ''' <summary>
        ''' The list page and the search pane of the list screen show parts of this view model.
        ''' </summary>
        Public ReadOnly Property ListPageViewModel As ListMainViewModel
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property FilterageViewModel As ListMainViewModel
            Get
                Return Me
            End Get
        End Property

        Public Property OptionenCommand As Command = New Command(AddressOf OptionenDelegate)

        Public Property FilterSettingCommand As New Command(AddressOf FilterSettingDelegate)

        Public Property DetachAtachCommand As New Command(AddressOf OnDetachAtachDelegate)

    End Class

End Namespace
