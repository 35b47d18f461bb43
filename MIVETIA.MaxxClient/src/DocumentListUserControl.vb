' Hosts the document list inside an outside program reached through a late-bound host object, and
' builds the view model graph that fits the chosen entry point. Initialize must run first: it
' captures the UI dispatcher and the host object that almost every other member needs, then
' creates or reuses the DocumentListViewModel and wires delegates from the view models back to
' host calls. Each host call goes through CallByName inside a synchronous Dispatcher.Invoke. In
' Boxx mode one view model is shared through MaxxBoxxHelper.Current and outlives this control.
' OnDisposing ends the lifetime: it saves user settings, then releases everything this instance
' owns.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' Exposed to COM under a fixed GUID and ProgID; ClassInterfaceType.None means COM callers reach it
''' only through IDocumentListUserControl.
''' </summary>
<Guid("CAA43CE6-DC2D-4C1D-A0D3-A3B1F9947172")>
<ComVisible(True)>
<ProgId("MIVETIA.MaxxClient.DocumentListControl")>
<ClassInterface(ClassInterfaceType.None)>
Public Class DocumentListUserControl
    Implements IDocumentListUserControl

    ''' <summary>
    ''' Key for both StoreWindowSettings and GetWindowSettings, so stored settings are read back
    ''' under the same name.
    ''' </summary>
    Public Const KeyWindowSettings32 As String = "WindowSettings32"

    Private _settings32 As Data.Settings32 = Nothing
    Private _documentListViewModel As ViewModel.DocumentListViewModel(Of DocumentListClientSettings) = Nothing
    Private _listMainViewModel As ViewModel.Document.ListMainViewModel = Nothing
    ''' <summary>
    ''' Fallback window sizes, used when the host reports a width or height below 300 or no host is
    ''' set.
    ''' </summary>
    Private ReadOnly _widthFAKT As Double = 1124
    Private ReadOnly _heightFAKT As Double = 868
    ''' <summary>
    ''' Late-bound host object; every use of it is a CallByName by member name, and Nothing turns
    ''' most host-facing members into no-ops or Nothing results.
    ''' </summary>
    Private _maxx32 As Object = Nothing

    Private _documentListClientSettings As DocumentListClientSettings = Nothing

    ''' <summary>
    ''' Stays Liste until Initialize stores the caller's value.
    ''' </summary>
    Private _programmEinstiegsPunkt As ProgrammEinstiegsPunkt = ProgrammEinstiegsPunkt.Liste

    ''' <summary>
    ''' Captured in Initialize; every host call and OnDisposing marshal through it, so those members
    ''' must not run before Initialize.
    ''' </summary>
    Private _currentDispatcher As Dispatcher

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private ReadOnly Property Maxx32 As Object
        Get
            Return _maxx32
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no host is set; otherwise the host's numeric value is wrapped in an IntPtr.
    ''' Each read makes a fresh host call.
    ''' </summary>
    Private ReadOnly Property FaktMainWindow_hWnd As IntPtr?
        Get
            Dim result As IntPtr? = Nothing
            If Me.Maxx32 IsNot Nothing Then
                _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() result = New IntPtr(CLng(CallByName(Me.Maxx32, "FaktMainWindow_hWnd", CallType.Get))))
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Example: host returns 250, so 300 is not reached and 868 is returned; host returns 900, so
    ''' 900 is used. With no host, result stays 0 and also falls back to 868.
    ''' </summary>
    Private ReadOnly Property FaktMainWindow_Height As Double
        Get
            Dim result As Double = 0I
            If Me.Maxx32 IsNot Nothing Then
                _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() result = CallByName(Me.Maxx32, "FaktMainWindow_Height", CallType.Get))
            End If
            If result < 300I Then
                result = _heightFAKT
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Same rule as the height with 1124 as the fallback, so dialogs sized "width - 100" get at
    ''' least 1024 by 768 on fallback.
    ''' </summary>
    Private ReadOnly Property FaktMainWindow_Width As Double
        Get
            Dim result As Double = 0I
            If Me.Maxx32 IsNot Nothing Then
                _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() result = CallByName(Me.Maxx32, "FaktMainWindow_Width", CallType.Get))
            End If
            If result < 300I Then
                result = _widthFAKT
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Created lazily on first read. In Boxx reuse, Initialize replaces the backing field with the
    ''' shared view model's settings, so later reads return that object.
    ''' </summary>
    Private ReadOnly Property DocumentListClientSettings As DocumentListClientSettings
        Get
            If _documentListClientSettings Is Nothing Then
                _documentListClientSettings = New DocumentListClientSettings()
            End If
            Return _documentListClientSettings
        End Get
    End Property

    Public ReadOnly Property ProgrammEinstiegsPunkt As ProgrammEinstiegsPunkt
        Get
            Return _programmEinstiegsPunkt
        End Get
    End Property

    Public ReadOnly Property CurrentDispatcher As Dispatcher
        Get
            Return _currentDispatcher
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the dispatcher and host object are stored before InitializeDatabaseSettings,
    ''' because that method calls the host through both. Any exception, including one from the
    ''' blocking Wait in the fallback branch, goes to the Catch, which resets the cursor and closes
    ''' the host window.
    ''' </summary>
    Public Sub Initialize(ByVal maxx32 As Object,
                          ByVal adressInfo32 As IAddressInfo32_DTO,
                          ByVal produktInfo32 As IProduktInfo32_DTO,
                          ByVal programmEinstiegsPunkt As ProgrammEinstiegsPunkt) Implements IDocumentListUserControl.Initialize
        Try
            Mouse.OverrideCursor = Cursors.Wait

            _currentDispatcher = Dispatcher.CurrentDispatcher

            ' Later checks override earlier ones. Example: with both address and product info
            ' under Liste, the type ends as Produkte; Boxx always ends as MaxxBoxx.
            Dim listTyp As DocumentListType = DocumentListType.Liste
            Dim kontaktInfo As DataContracts.KontaktInfo = Nothing
            Dim produktInfo As DataContracts.ProduktInfo = Nothing
            _programmEinstiegsPunkt = programmEinstiegsPunkt
            _maxx32 = maxx32
            Me.InitializeDatabaseSettings()
            If adressInfo32 IsNot Nothing Then
                kontaktInfo = AddressInfo32_DTO.ToMaxxKontaktInfo(adressInfo32)
                listTyp = DocumentListType.Adressen
            End If
            If produktInfo32 IsNot Nothing Then
                produktInfo = ProduktInfo32_DTO.ToMaxxProduktInfo(produktInfo32)
                listTyp = DocumentListType.Produkte
            End If
            If programmEinstiegsPunkt = ProgrammEinstiegsPunkt.Boxx Then
                listTyp = DocumentListType.MaxxBoxx
            End If

            ' Set before any view model is built, so creation already sees the FaktWPF program
            ' key.
            ThemeManager.ProgrammKey = DataContracts.ProgramKey.FaktWPF
            Dim isBoxxNopwOpen As Boolean = False
            Select Case programmEinstiegsPunkt
                Case ProgrammEinstiegsPunkt.Liste
                    ' The failure callback lets view model creation close the host window itself
                    ' when it fails.
                    _documentListViewModel = ViewModel.DocumentListViewModel(Of DocumentListClientSettings).CreateDocumentListViewModel(
                        New MessageService(),
                        New DocumentListDataService(Of DocumentListClientSettings)(
                            Me.DocumentListClientSettings,
                            listTyp,
                            kontaktInfo,
                            adressInfo32,
                            produktInfo,
                            Me),
                        New WebApiClient(DataContracts.ProgramKey.FaktWPF, Me.DocumentListClientSettings.DatabaseGuid),
                        Sub(ex)
                            Me.CloseMaxxWindowOnInitializeFailure(ex)
                        End Sub)
                Case ProgrammEinstiegsPunkt.Boxx
                    ' The first Boxx open creates the shared view model. If its creation fails,
                    ' the callback clears the shared slot so the next open tries again instead of
                    ' reusing a broken instance.
                    If MaxxBoxxHelper.Current.DocumentListViewModel Is Nothing Then
                        _documentListViewModel = ViewModel.DocumentListViewModel(Of DocumentListClientSettings).CreateDocumentListViewModel(
                            New MessageService(),
                            New DocumentListDataService(Of DocumentListClientSettings)(
                                Me.DocumentListClientSettings,
                                listTyp,
                                kontaktInfo,
                                adressInfo32,
                                produktInfo,
                                Me),
                            New WebApiClient(DataContracts.ProgramKey.FaktWPF, Me.DocumentListClientSettings.DatabaseGuid),
                            Sub(ex)
                                MaxxBoxxHelper.Current.DocumentListViewModel = Nothing
                                Me.CloseMaxxWindowOnInitializeFailure(ex)
                            End Sub)
                    Else
                        ' Reusing the shared view model also adopts its settings object, so this
                        ' control and the view model read the same settings.
                        _documentListViewModel = MaxxBoxxHelper.Current.DocumentListViewModel
                        _documentListClientSettings = _documentListViewModel.ClientSettings
                        isBoxxNopwOpen = True
                    End If
                    ' Re-registers the shared view model and points the helper's callbacks at this
                    ' instance, so popups and unread counts go to the current control.
                    MaxxBoxxHelper.Current.DocumentListViewModel = _documentListViewModel
                    MaxxBoxxHelper.Current.ShowNewDocumentsDelegate = AddressOf Me.ShowNewDocuments
                    AddHandler MaxxBoxxHelper.Current.DocumentListViewModel.PropertyChanged, AddressOf Me.DocumentListViewModelPropertyChanged
                    MaxxBoxxHelper.Current.NotificationIsEnabledChangedDelegate = AddressOf Me.RefreshCountUnreadDocuments
                    MaxxBoxxHelper.Current.InitializeNotification()
                Case Else
                    ' Entry points other than Liste and Boxx create the view model asynchronously
                    ' on a pool thread and block until it completes; no window-level
                    ' ListMainViewModel is built for them.
                    Task.Run(Async Function()
                                 _documentListViewModel = Await ViewModel.DocumentListViewModel(Of DocumentListClientSettings).CreateDocumentListViewModelAsync(
                                     New MessageService(),
                                     New DocumentListDataService(Of DocumentListClientSettings)(
                                         Me.DocumentListClientSettings,
                                         listTyp,
                                         kontaktInfo,
                                         adressInfo32,
                                         produktInfo,
                                         Me),
                                     New WebApiClient(DataContracts.ProgramKey.FaktWPF, Me.DocumentListClientSettings.DatabaseGuid))
                             End Function).Wait()
                    ' Creation can finish without an exception and still yield Nothing; the window
                    ' is closed with no message in that case.
                    If _documentListViewModel Is Nothing Then
                        Me.CloseMaxxWindowOnInitializeFailure(Nothing)
                        Return
                    End If
            End Select
            ' Reached by every path that has a view model, so selection behaves the same for all
            ' entry points.
            _documentListViewModel.SelectionMode = ViewModel.SelectionMode.PdfInWindowsTemp
            If programmEinstiegsPunkt = ProgrammEinstiegsPunkt.Liste Or programmEinstiegsPunkt = ProgrammEinstiegsPunkt.Boxx Then
                ' The host window handle is passed only when the host reports one; the last
                ' argument is True only for Boxx.
                If Me.FaktMainWindow_hWnd IsNot Nothing Then
                    _listMainViewModel = New ViewModel.Document.ListMainViewModel(_documentListViewModel,
                                                         Me.FaktMainWindow_hWnd,
                                                         programmEinstiegsPunkt = ProgrammEinstiegsPunkt.Boxx)
                Else
                    _listMainViewModel = New ViewModel.Document.ListMainViewModel(_documentListViewModel,
                                                         programmEinstiegsPunkt = ProgrammEinstiegsPunkt.Boxx)
                End If
                ' Only a reused Boxx view model refreshes its attach/detach state, since a new one
                ' has no earlier state.
                If isBoxxNopwOpen = True Then
                    Me.DocumentListClientSettings.RefreshAtachDetachState()
                End If
                DocumentListMainView1.DataContext = _listMainViewModel
            End If

            If programmEinstiegsPunkt = ProgrammEinstiegsPunkt.Liste Or programmEinstiegsPunkt = ProgrammEinstiegsPunkt.Boxx Then
                ' Connects selection and master-data actions in the list UI to host dialogs
                ' through this control.
                _listMainViewModel.QueryViewModel.GetKontaktInfoDelegate = AddressOf Me.GetKontaktInfo
                _listMainViewModel.ListViewModel.ShowKontaktStammdatenDelegate = AddressOf Me.ShowKontaktStammdaten
                _listMainViewModel.QueryViewModel.GetProduktInfoDelegate = AddressOf Me.GetProduktInfo
                _listMainViewModel.ListViewModel.ShowProduktStammdatenDelegate = AddressOf Me.ShowProduktStammdaten
                _listMainViewModel.DetachAtachDelegate = AddressOf Me.DetachAtach
            End If

            ' These delegates are Shared members of the view model types, so they are set for
            ' every entry point, and the most recently initialized control's methods serve all
            ' instances.
            ViewModel.Document.PropertiesViewModel.GetKontaktInfoDelegate = AddressOf Me.GetKontaktInfo
            ViewModel.Document.PropertiesViewModel.GetKontaktInfoByIDDelegate = AddressOf Me.GetKontaktPropertiesInfo
            ViewModel.Document.PropertiesViewModel.GetProduktInfoDelegate = AddressOf Me.GetProduktInfo
            ViewModel.Document.PropertiesViewModel.GetProduktInfoByIDDelegate = AddressOf Me.GetProduktPropertiesInfo

            ViewModel.Document.BoxxPopUpViewModel.GetKontaktInfoByIDDelegate = AddressOf Me.GetKontaktPropertiesInfo
            ViewModel.Document.BoxxPopUpViewModel.GetProduktInfoByIDDelegate = AddressOf Me.GetProduktPropertiesInfo

            ' The wait cursor is cleared before the modal dialogs of the file and mail entry
            ' points, which would otherwise show the wait cursor the whole time.
            Mouse.OverrideCursor = Nothing
            Select Case programmEinstiegsPunkt
                Case ProgrammEinstiegsPunkt.DateiHinzufuegen
                    Me.AddFileDelegate()
                Case ProgrammEinstiegsPunkt.EmailHinzufuegen
                    Me.AddMailDelegate()
            End Select

        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
            Me.CloseMaxxWindowOnInitializeFailure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flag 0 shows an info box and 1 an error box; any other value shows nothing.
    ''' </summary>
    Public Sub ShowMessageBox(ByVal message As String, ByVal flag As Integer) Implements IDocumentListUserControl.ShowMessageBox
        Select Case flag
            Case 0
                UIFunction.ShowMessageBoxInfo(message)
            Case 1
                UIFunction.ShowMessageBoxError(message)
        End Select
    End Sub

    ''' <summary>
    ''' Queued with BeginInvoke and not awaited: hiding and re-showing the control runs later on the
    ''' UI thread, after this call returns.
    ''' </summary>
    Public Sub ForceWindowResponce() Implements IDocumentListUserControl.ForceWindowResponce
        _currentDispatcher.BeginInvoke(Sub()
                                           Me.Visible = False
                                           Me.Visible = True
                                       End Sub)
    End Sub

    ''' <summary>
    ''' Runs on the captured dispatcher. User settings are saved before the references are cleared.
    ''' Any exception during teardown is caught and dropped, so this method does not throw to its
    ''' caller.
    ''' </summary>
    Public Sub OnDisposing() Implements IDocumentListUserControl.OnDisposing
        Try
            _currentDispatcher.Invoke(Sub()
                                          ' The shared Boxx view model outlives this control, so a later
                                          ' Boxx open reuses it; MaxxBoxxHelper.ResetMaxxBoxx releases it.
                                          If _documentListViewModel IsNot Nothing AndAlso _documentListViewModel IsNot MaxxBoxxHelper.Current.DocumentListViewModel Then
                                              _documentListViewModel.Dispose()
                                          End If
                                          If _listMainViewModel IsNot Nothing Then
                                              _listMainViewModel.Dispose()
                                          End If
                                          If _documentListClientSettings IsNot Nothing Then
                                              _documentListClientSettings.StoreUserSettings()
                                          End If
                                          _settings32 = Nothing
                                          _documentListClientSettings = Nothing
                                          _maxx32 = Nothing
                                          _documentListViewModel = Nothing
                                          _listMainViewModel = Nothing
                                          MyBase.Dispose()
                                      End Sub)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub StoreUserSettings() Implements IDocumentListUserControl.StoreUserSettings
        If _documentListClientSettings IsNot Nothing Then _documentListClientSettings.StoreUserSettings()
    End Sub

    ''' <summary>
    ''' A Nothing argument is ignored, leaving earlier stored settings in place.
    ''' </summary>
    Public Sub StoreWindowSettings(ByVal windowSettings As WindowSettings32_DTO) Implements IDocumentListUserControl.StoreWindowSettings
        If windowSettings IsNot Nothing Then Data.DataAccess32.StoreMaxxWindowSettings(KeyWindowSettings32, windowSettings)
    End Sub

    Public Function GetWindowSettings() As WindowSettings32_DTO Implements IDocumentListUserControl.GetWindowSettings
        Return Data.DataAccess32.GetMaxxWindowSettings(KeyWindowSettings32)
    End Function

    ''' <summary>
    ''' Returns Nothing with no host, and also when the host returns anything that is not an
    ''' AddressInfo32_DTO, since TryCast yields Nothing then.
    ''' </summary>
    Public Function GetKontaktInfoByEmailAddress(ByVal emailAddress As String) As DataContracts.KontaktInfo
        If Me.Maxx32 Is Nothing Then
            Return Nothing
        Else
            Dim ergebnis As DataContracts.KontaktInfo = Nothing
            _currentDispatcher.Invoke(DispatcherPriority.Normal,
                                      Sub()
                                          Dim adressInfo As AddressInfo32_DTO = TryCast(CallByName(Me.Maxx32, "GetKontaktInfoByEmailAddress", CallType.Method, emailAddress), AddressInfo32_DTO)
                                          If adressInfo IsNot Nothing Then
                                              ergebnis = AddressInfo32_DTO.ToMaxxKontaktInfo(adressInfo)
                                          End If
                                      End Sub)

            Return ergebnis
        End If
    End Function

    ''' <summary>
    ''' Forwards the id and address to the host; nothing is returned or checked.
    ''' </summary>
    Public Sub UpdateKontaktEmailAddress(ByVal addressID As Long, ByVal emailAddress As String)
        If Me.Maxx32 IsNot Nothing Then
            _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() CallByName(Me.Maxx32, "UpdateKontaktEmailAddress", CallType.Method, addressID, emailAddress))
        End If
    End Sub

    ''' <summary>
    ''' Invoked through ListMainViewModel.DetachAtachDelegate; the host does the actual work.
    ''' </summary>
    Private Sub DetachAtach()
        If Me.Maxx32 IsNot Nothing Then
            _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() CallByName(Me.Maxx32, "DetachAtach", CallType.Method))
        End If
    End Sub

    ''' <summary>
    ''' True when the user cancelled the sign-in dialog, also when wrapped (AggregateException); False
    ''' for Nothing.
    ''' </summary>
    Public Shared Function IsUserCanceledAuthenticationException(ByVal ex As Exception) As Boolean
        ' Walks the whole InnerException chain. Example: AggregateException wrapping an
        ' AdalException with AuthenticationCanceled returns True on the second pass.
        While ex IsNot Nothing
            Dim adalException = TryCast(ex, Microsoft.IdentityModel.Clients.ActiveDirectory.AdalException)
            If adalException IsNot Nothing AndAlso adalException.ErrorCode = Microsoft.IdentityModel.Clients.ActiveDirectory.AdalError.AuthenticationCanceled Then Return True
            ex = ex.InnerException
        End While
        Return False
    End Function

    ''' <summary>
    ''' The user-cancelled authentication case skips the message but still closes the host window.
    ''' Nothing (creation failed without an exception) shows no message.
    ''' InnerException is preferred so that wrapped errors such as the AggregateException from
    ''' Wait() show their cause.
    ''' </summary>
    Private Sub CloseMaxxWindowOnInitializeFailure(ByVal ex As Exception)
        If ex IsNot Nothing AndAlso Not IsUserCanceledAuthenticationException(ex) Then
            If ex.InnerException IsNot Nothing Then
                UIFunction.ShowException(ex.InnerException)
            Else
                UIFunction.ShowException(ex)
            End If
        End If
        ' The host window is closed even when no message was shown, such as for a cancelled
        ' sign-in or a Nothing exception.
        If Me.Maxx32 IsNot Nothing Then
            _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() CallByName(Me.Maxx32, "CloseMaxxWindowOnInitializeFailure", CallType.Method))
        End If
    End Sub

    ''' <summary>
    ''' Only runs with a host; _settings32 is created once and reused on later calls. The host's
    ''' settings DTO chooses between SQL Server and JET setup.
    ''' </summary>
    Private Sub InitializeDatabaseSettings()
        If Me.Maxx32 IsNot Nothing Then
            If _settings32 Is Nothing Then _settings32 = New Data.Settings32()
            Dim settings32 As Data.Settings32_DTO = Nothing
            _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() settings32 = CType(CallByName(Me.Maxx32, "GetDatabaseSettings", CallType.Method), Data.Settings32_DTO))
            If settings32.UseSQLServer = True Then
                _settings32.InitialzeSQLDatabase(settings32.SQLServerName,
                                                settings32.SQLUserName,
                                                settings32.SQLUserPassword,
                                                settings32.SQLDatabaseName,
                                                settings32.SQLDatabaseNameBenutzer,
                                                settings32.BenutzerID)
            Else
                _settings32.InitialzeJETDatabase(settings32.JETFileName,
                                                settings32.BenutzerID,
                                                settings32.JETFileNameBenutzer)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Serves the QueryViewModel and PropertiesViewModel delegates; the host shows its product
    ''' selection and its result is converted to the data contract.
    ''' </summary>
    Private Function GetProduktInfo() As DataContracts.ProduktInfo
        If Me.Maxx32 Is Nothing Then
            Return Nothing
        Else
            Dim ergebnis As DataContracts.ProduktInfo = Nothing
            _currentDispatcher.Invoke(DispatcherPriority.Normal,
                                      Sub()
                                          ' TryCast means any other return type, including
                                          ' Nothing, gives a Nothing result instead of an
                                          ' exception.
                                          Dim produktInfo As ProduktInfo32_DTO = TryCast(CallByName(_maxx32, "ShowProductsAndGetProductInfoValues", CallType.Method), ProduktInfo32_DTO)
                                          If produktInfo IsNot Nothing Then
                                              ergebnis = ProduktInfo32_DTO.ToMaxxProduktInfo(produktInfo)
                                          End If
                                      End Sub)

            Return ergebnis
        End If
    End Function

    ''' <summary>
    ''' Looks a product up by id; the conversion runs after the dispatcher call returns, on the
    ''' caller's thread.
    ''' </summary>
    Private Function GetProduktPropertiesInfo(ByVal id As Integer) As ProduktPropertiesInfo
        If Me.Maxx32 Is Nothing Then
            Return Nothing
        Else
            Dim ergebnis As ProduktInfo32_DTO = Nothing
            _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() ergebnis = TryCast(CallByName(Me._maxx32, "GetProduktInfo", CallType.Method, id), ProduktInfo32_DTO))
            If ergebnis IsNot Nothing Then
                Return ProduktInfo32_DTO.ToMaxxProduktPropertiesInfo(ergebnis)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Address counterpart of GetProduktInfo: the host shows its address selection, and a non-DTO
    ''' result gives Nothing.
    ''' </summary>
    Private Function GetKontaktInfo() As DataContracts.KontaktInfo
        If Me.Maxx32 Is Nothing Then
            Return Nothing
        Else
            Dim ergebnis As DataContracts.KontaktInfo = Nothing
            _currentDispatcher.Invoke(DispatcherPriority.Normal,
                                      Sub()
                                          Dim kontaktInfo As AddressInfo32_DTO = TryCast(CallByName(_maxx32, "ShowAdressesAndGetAdressInfoValues", CallType.Method), AddressInfo32_DTO)
                                          If kontaktInfo IsNot Nothing Then
                                              ergebnis = AddressInfo32_DTO.ToMaxxKontaktInfo(kontaktInfo)
                                          End If
                                      End Sub)

            Return ergebnis
        End If
    End Function

    ''' <summary>
    ''' Looks an address up by id; a result that is not an AddressInfo32_DTO yields Nothing.
    ''' </summary>
    Private Function GetKontaktPropertiesInfo(ByVal id As Integer) As KontaktPropertiesInfo
        If Me.Maxx32 Is Nothing Then
            Return Nothing
        Else
            Dim ergebnis As AddressInfo32_DTO = Nothing
            _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() ergebnis = TryCast(CallByName(Me._maxx32, "GetAdressInfo", CallType.Method, id), AddressInfo32_DTO))
            If ergebnis IsNot Nothing Then
                Return AddressInfo32_DTO.ToMaxxKontaktPropertiesInfo(ergebnis)
            Else
                Return Nothing
            End If
        End If
    End Function

    Private Sub ShowKontaktStammdaten(ByVal id As Integer)
        If Me.Maxx32 IsNot Nothing Then
            _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() CallByName(Me._maxx32, "ShowKontaktStammdaten", CallType.Method, id))
        End If
    End Sub

    ''' <summary>
    ''' The host member called is named ShowArtikelStammdaten, not ShowProduktStammdaten.
    ''' </summary>
    Private Sub ShowProduktStammdaten(ByVal id As Integer)
        If Me.Maxx32 IsNot Nothing Then
            _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() CallByName(Me._maxx32, "ShowArtikelStammdaten", CallType.Method, id))
        End If
    End Sub

    ''' <summary>
    ''' Registered as MaxxBoxxHelper's ShowNewDocumentsDelegate; the popup works on the shared Boxx
    ''' view model, not this control's field.
    ''' </summary>
    Private Sub ShowNewDocuments()
        Dim viewModel As New ViewModel.Document.BoxxPopUpViewModel(MaxxBoxxHelper.Current.DocumentListViewModel, Me.FaktMainWindow_hWnd)
        UIFunction.ShowDialog(viewModel, "Neue offene Dokumente", False, Nothing, Nothing, Nothing, Nothing, Me.FaktMainWindow_hWnd)
    End Sub

    ''' <summary>
    ''' When the Boxx object is set, this control subscribes to it so unread-count changes reach
    ''' RefreshCountUnreadDocuments. If Boxx is Nothing at that moment, nothing is hooked.
    ''' </summary>
    Private Sub DocumentListViewModelPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("Boxx") Then
            If MaxxBoxxHelper.Current.DocumentListViewModel.Boxx IsNot Nothing Then
                AddHandler MaxxBoxxHelper.Current.DocumentListViewModel.Boxx.PropertyChanged, AddressOf Me.BoxxPropertyChanged
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only CountUnreadDocuments changes are forwarded; all other property changes are ignored.
    ''' </summary>
    Private Sub BoxxPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("CountUnreadDocuments") Then
            Me.RefreshCountUnreadDocuments()
        End If
    End Sub

    ''' <summary>
    ''' Also called through NotificationIsEnabledChangedDelegate, so switching notifications
    ''' re-sends the count.
    ''' </summary>
    Private Sub RefreshCountUnreadDocuments()
        If Me.Maxx32 IsNot Nothing Then
            Dim count As Integer = 0
            ' Example: notifications on and 5 unread gives the host 5; notifications off, or no
            ' Boxx yet, gives 0.
            If MaxxBoxxHelper.Current.NotificationIsEnabled Then
                If MaxxBoxxHelper.Current.DocumentListViewModel.Boxx IsNot Nothing Then
                    count = MaxxBoxxHelper.Current.DocumentListViewModel.Boxx.CountUnreadDocuments
                End If
            End If
            _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() CallByName(Me._maxx32, "RefreshCountUnreadDocuments", CallType.Method, count))
        End If
    End Sub

    ''' <summary>
    ''' The parameter is not used; the result is always "DocumentProperties.DialogTitle", passed to
    ''' ShowDialog together with an empty title string.
    ''' </summary>
    Protected Function GetBindingPathEigenschaftenDialog(ByVal ViewModel As ViewModel.Document.PropertiesViewModel) As String
        Return String.Format("{0}.{1}", "DocumentProperties", "DialogTitle")
    End Function

    ''' <summary>
    ''' Async Sub: Initialize resumes once the first Await is reached. The properties dialog opens
    ''' only if the mail dialog returns True.
    ''' </summary>
    Private Async Sub AddMailDelegate()
        Try
            Dim viewModel As New ViewModel.EmailViewModel(_documentListViewModel.MessageService, _documentListViewModel.DataService.UserSettings)
            ' The dialog is sized 100 smaller than the host window in each direction, for example
            ' 1024 by 768 with the fallback size.
            Dim dialogResult = UIFunction.ShowDialog(viewModel, "E-Mail auswählen", False, String.Empty, Me.FaktMainWindow_Width - 100I, Me.FaktMainWindow_Height - 100I, Nothing, Me.FaktMainWindow_hWnd)
            If dialogResult = True Then
                Dim propertiesViewModel As ViewModel.DocumentPropertiesViewModel = Await _documentListViewModel.CreateDocumentPropertiesViewModelAsync(viewModel)
                Dim model As New ViewModel.Document.PropertiesViewModel(propertiesViewModel, _documentListViewModel, Me.FaktMainWindow_hWnd)
                UIFunction.ShowDialog(model, String.Empty, False, Me.GetBindingPathEigenschaftenDialog(model), Me.FaktMainWindow_Width - 100I, Me.FaktMainWindow_Height - 100I, Nothing, Me.FaktMainWindow_hWnd)
            End If
        Catch ex As Exception
            UIFunction.ShowException(ex)
        Finally
            ' Always runs, even after an error or a cancel: the host is told the UI closed, and
            ' this control is torn down. The file and mail entry points are therefore one-shot.
            If Me.Maxx32 IsNot Nothing Then
                _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() CallByName(Me._maxx32, "OnMaxxUIClosed", CallType.Method))
                Me.OnDisposing()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the properties view model from the chosen file paths and shows it modally with the
    ''' same sizing and owner as the mail flow.
    ''' </summary>
    Private Async Function OpenPropertiesView(ByVal FilesNames() As String) As Task
        Dim propertiesViewModel As ViewModel.DocumentPropertiesViewModel = Await _documentListViewModel.CreateDocumentPropertiesViewModelAsync(FilesNames)
        Dim model As New ViewModel.Document.PropertiesViewModel(propertiesViewModel, _documentListViewModel, Me.FaktMainWindow_hWnd)
        UIFunction.ShowDialog(model, String.Empty, False, Me.GetBindingPathEigenschaftenDialog(model), Me.FaktMainWindow_Width - 100I, Me.FaktMainWindow_Height - 100I, Nothing, Me.FaktMainWindow_hWnd)
    End Function

    ''' <summary>
    ''' Multiselect lets one dialog pass several paths. A cancelled dialog skips the properties view
    ''' but still reaches the Finally teardown.
    ''' </summary>
    Public Async Sub AddFileDelegate()
        Try
            Dim dialog As New Microsoft.Win32.OpenFileDialog()
            dialog.Multiselect = True
            Dim dialogResult = dialog.ShowDialog()
            If dialogResult = True Then
                Await Me.OpenPropertiesView(dialog.FileNames)
            End If
        Catch ex As Exception
            UIFunction.ShowException(ex)
        Finally
            If Me.Maxx32 IsNot Nothing Then
                _currentDispatcher.Invoke(DispatcherPriority.Normal, Sub() CallByName(Me._maxx32, "OnMaxxUIClosed", CallType.Method))
                Me.OnDisposing()
            End If
        End Try
    End Sub

End Class
