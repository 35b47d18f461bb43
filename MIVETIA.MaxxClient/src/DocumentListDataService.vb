' Supplies the document list view model with its settings, the current contact and product, and
' contact e-mail operations, and hands all data work to the hosting DocumentListUserControl. The
' constructor stores the control, client settings and DTOs, then wraps the settings in a
' UserSettingsDocumentList. InitializeAsync awaits the base initialization first and then the
' client settings initialization for the list type and entry point. Lookups and e-mail updates run
' the control's calls on the thread pool, while confirmation questions appear before any await.
' UserSettingsDocumentList caches user choices lazily and writes changes back to the client
' settings or the MaxxBoxx settings store.
Imports System.ComponentModel
Imports MIVETIA.MaxxClient.ViewModel
Imports MIVETIA.MaxxClient.BusinessLogic
Imports MIVETIA.MaxxClient.DataContracts
Imports System.Windows.Threading
Imports MIVETIA.Base
Imports System.Windows.Forms

''' <summary>
''' The type parameter fixes which DocumentListClientSettings subclass ClientSettings exposes to the
''' view model.
''' </summary>
Public Class DocumentListDataService(Of T As DocumentListClientSettings)
    Inherits MIVETIA.MaxxClient.DataService
    Implements MIVETIA.MaxxClient.ViewModel.IDocumentListDataService(Of T)


    Public ReadOnly Property ClientSettings As T Implements IDocumentListDataService(Of T).ClientSettings

    Public ReadOnly Property UserSettings As IUserSettingsDocumentList Implements IDocumentListDataService(Of T).UserSettings

    Public ReadOnly Property CurrentKontakt As KontaktInfo Implements IDocumentListDataService(Of T).CurrentKontakt
        Get
            Return _currentKontakt
        End Get
    End Property

    Public ReadOnly Property CurrentProdukt As ProduktInfo Implements IDocumentListDataService(Of T).CurrentProdukt
        Get
            Return _currentProdukt
        End Get
    End Property

    ''' <summary>
    ''' Always Nothing: this service reports no current Beleg.
    ''' </summary>
    Public ReadOnly Property CurrentBeleg As BelegInfo Implements IDocumentListDataService(Of T).CurrentBeleg
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IsMaxxBoxx As Boolean Implements IDocumentListDataService(Of T).IsMaxxBoxx
        Get
            Return _isMaxxBoxx
        End Get
    End Property

    Private _documentListUserControl As DocumentListUserControl = Nothing

    ''' <summary>
    ''' Read from the control on each access instead of being cached.
    ''' </summary>
    Public ReadOnly Property Dispatcher As Dispatcher Implements IDocumentListDataService(Of T).Dispatcher
        Get
            Return _documentListUserControl.CurrentDispatcher
        End Get
    End Property

    Private _addressInfo32_DTO As IAddressInfo32_DTO = Nothing
    ''' <summary>
    ''' Assignable only in the constructor; InitializeAsync passes it to
    ''' ClientSettings.InitializeAsync.
    ''' </summary>
    Private ReadOnly Property DocumentListType As DocumentListType = DocumentListType.None
    Private _currentKontakt As KontaktInfo = Nothing
    Private _currentProdukt As ProduktInfo = Nothing
    Private _isMaxxBoxx As Boolean = False
    ''' <summary>
    ''' documentListUserControl must not be Nothing, because it is read at once for the entry
    ''' point. KontaktInfo32 may be Nothing; an e-mail update then always asks the user first.
    ''' </summary>
    Public Sub New(settings As T, documentListType As DocumentListType, Kontakt As KontaktInfo, KontaktInfo32 As IAddressInfo32_DTO, Produkt As ProduktInfo, documentListUserControl As DocumentListUserControl)

        _documentListUserControl = documentListUserControl
        ClientSettings = settings
        Me.DocumentListType = documentListType
        ' Built after ClientSettings is assigned, because UserSettingsDocumentList keeps that
        ' instance and reads and writes its UserSettings.
        UserSettings = New UserSettingsDocumentList(ClientSettings)

        _currentKontakt = Kontakt
        _addressInfo32_DTO = KontaktInfo32
        _currentProdukt = Produkt

        ' MaxxBoxx mode depends only on the control's entry point, not on documentListType; any
        ' other entry point leaves it False.
        If documentListUserControl.ProgrammEinstiegsPunkt = ProgrammEinstiegsPunkt.Boxx Then
            _isMaxxBoxx = True
        End If

    End Sub

    ' Um zu erkennen, ob Aufrufe redundant sind
    Private _disposedValue As Boolean

    ''' <summary>
    ''' Not raised anywhere in this class.
    ''' </summary>
    Public Event SelectedParameterChanged As EventHandler(Of EventArgs) Implements IDocumentListDataService(Of T).SelectedParameterChanged

    Public Function GetSelectedParameterPropertyNames() As IEnumerable(Of String) Implements IDocumentListDataService(Of T).GetSelectedParameterPropertyNames
        ' An empty array rather than Nothing, so callers can enumerate it directly.
        Return New String() {}
    End Function

    ''' <summary>
    ''' The booking month, year and fiscal year queries all return Nothing, which callers receive as
    ''' no value.
    ''' </summary>
    Public Function GetAktuellesBuchungsMonat() As Integer? Implements IDocumentListDataService(Of T).GetAktuellesBuchungsMonat
        Return Nothing
    End Function

    Public Function GetAktuellesBuchungsJahr() As Integer? Implements IDocumentListDataService(Of T).GetAktuellesBuchungsJahr
        Return Nothing
    End Function


    ''' <summary>
    ''' Unlike GetSelectedParameterPropertyNames, these sequences are Nothing rather than empty.
    ''' </summary>
    Public Function GetMoeglicheBuchungsJahre() As IEnumerable(Of Integer) Implements IDocumentListDataService(Of T).GetMoeglicheBuchungsJahre
        Return Nothing
    End Function

    Public Function GetMoeglicheWirtschaftsJahre() As IEnumerable(Of Integer) Implements IDocumentListDataService(Of T).GetMoeglicheWirtschaftsJahre
        Return Nothing
    End Function

    Public Function GetWirtschaftsjahrBeginntMitMonat() As Integer? Implements IDocumentListDataService(Of T).GetWirtschaftsjahrBeginntMitMonat
        Return Nothing
    End Function

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only sets the flag, so repeated calls do nothing; no resources are released here.
        If Not Me._disposedValue Then

            Me._disposedValue = True
        End If
    End Sub

#Region "IDisposable Support"
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Overrides Async Function InitializeAsync() As Task Implements IDataService.InitializeAsync
        Await MyBase.InitializeAsync()

        ' Runs after the base initialization has completed and passes the list type from the
        ' constructor with the control's entry point.
        Await ClientSettings.InitializeAsync(DocumentListType, _documentListUserControl.ProgrammEinstiegsPunkt)

    End Function

    Public Async Function GetKontaktInfoByEmailAddressAsync(emailAddress As String) As Task(Of KontaktInfo) Implements IDocumentListDataService(Of T).GetKontaktInfoByEmailAddressAsync
        Dim retVal As KontaktInfo = Nothing
        ' The control's lookup runs on the thread pool, and the lambda writes its result into
        ' retVal, which stays Nothing if the lookup returns Nothing.
        Await Task.Run(Sub() retVal = _documentListUserControl.GetKontaktInfoByEmailAddress(emailAddress))
        Return retVal
    End Function

    Public Async Function UpdateKontaktEmailAddressAsync(kontaktInfo As KontaktInfo, emailAddress As String) As Task Implements IDocumentListDataService(Of T).UpdateKontaktEmailAddressAsync
        Try
            ' Without a FaktAdressenId there is no linked address to update, so nothing happens
            ' and no question is shown.
            If kontaktInfo.FaktAdressenId Is Nothing Then 'keine FA-ID hierreh
            Else
                ' The fast path applies only when the passed DTO is the linked address itself,
                ' e.g. DTO.ID 5 and FaktAdressenId 5; a Nothing DTO or a different ID falls to the
                ' confirmation branch.
                If _addressInfo32_DTO IsNot Nothing AndAlso _addressInfo32_DTO.ID = kontaktInfo.FaktAdressenId Then 'alles klar, anpassen
                    ' An address that already holds this e-mail needs no update and no question.
                    If AddressInfo32_DTO.EmailAdresseIstVorhanden(_addressInfo32_DTO, emailAddress) Then
                    Else
                        ' An address with no e-mail yet gets the new one without asking; one that
                        ' already has a different e-mail keeps it unless the user answers Yes.
                        If String.IsNullOrEmpty(_addressInfo32_DTO.EmailAddress) Then
                            Await Task.Run(Sub() _documentListUserControl.UpdateKontaktEmailAddress(_addressInfo32_DTO.ID, emailAddress))
                        Else
                            If System.Windows.Forms.MessageBox.Show("Soll die E-Mail-Adresse beim verknüpften Kontakt hinterlegt werden?", "maxx", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                Await Task.Run(Sub() _documentListUserControl.UpdateKontaktEmailAddress(_addressInfo32_DTO.ID, emailAddress))
                            End If
                        End If
                    End If
                Else
                    ' For a missing or different DTO the user is always asked, and the update
                    ' targets FaktAdressenId rather than a DTO ID.
                    If System.Windows.Forms.MessageBox.Show("Soll die E-Mail-Adresse beim verknüpften Kontakt hinterlegt werden?", "maxx", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        Await Task.Run(Sub() _documentListUserControl.UpdateKontaktEmailAddress(kontaktInfo.FaktAdressenId.Value, emailAddress))
                    End If
                End If
            End If
        Catch ex As Exception
            ' Every failure in the branches, including the thread-pool update or a Nothing
            ' kontaktInfo, ends in this error box; the exception is not rethrown, so the returned
            ' task completes normally.
            System.Windows.Forms.MessageBox.Show("Das Hinterlegen der E-Mail-Adresse war nicht erfolgreich.", "maxx", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

End Class


''' <summary>
''' Lazily copies user choices from the client settings, writes changes back, and keeps the MaxxBoxx
''' settings as a JSON string in DataAccess32.
''' </summary>
Public Class UserSettingsDocumentList
    Inherits MIVETIA.ObjectBase
    Implements MIVETIA.MaxxClient.ViewModel.IUserSettingsDocumentList

    Public Sub New(ClientSettings As DocumentListClientSettings)
        _clientSettings = ClientSettings
    End Sub

    Private _clientSettings As DocumentListClientSettings = Nothing

    Private _deleteSourceFileIsChecked As Boolean? = Nothing
    Public Property DeleteSourceFileIsChecked As Boolean? Implements IUserSettingsDocumentList.DeleteSourceFileIsChecked
        Get
            ' Loads only while nothing is cached; if UserSettings is Nothing the value stays
            ' Nothing and the load is retried on the next read.
            If Not _deleteSourceFileIsChecked.HasValue Then _deleteSourceFileIsChecked = _clientSettings.UserSettings?.DeleteSourceFileIsChecked
            Return _deleteSourceFileIsChecked
        End Get
        Set(value As Boolean?)
            ' Writes through only when SetProperty reports a change; UserSettings is dereferenced
            ' directly here, so it must exist at that point.
            If SetProperty(_deleteSourceFileIsChecked, value) Then
                _clientSettings.UserSettings.DeleteSourceFileIsChecked = value
            End If
        End Set
    End Property


    Private _emailAddOption As Integer? = Nothing
    Public Property EmailAddOption As Integer? Implements IUserSettingsDocumentList.EmailAddOption
        Get
            ' Same lazy load as DeleteSourceFileIsChecked: a Nothing UserSettings or Nothing
            ' stored option leaves the cache empty.
            If Not _emailAddOption.HasValue Then _emailAddOption = _clientSettings.UserSettings?.EmailAddOption
            Return _emailAddOption
        End Get
        Set(value As Integer?)
            ' Changed values are copied to the client settings the same way.
            If SetProperty(_emailAddOption, value) Then
                _clientSettings.UserSettings.EmailAddOption = value
            End If
        End Set
    End Property

    Private _maxxBoxxSettingJsonString As String = String.Empty
    Public Property MaxxBoxxSettingJsonString As String Implements IUserSettingsDocumentList.MaxxBoxxSettingJsonString
        Get
            ' The two parts form the key maxxboxxSettings; an empty or Nothing stored value leaves
            ' the cache empty, so every read queries DataAccess32 again.
            If String.IsNullOrEmpty(_maxxBoxxSettingJsonString) Then _maxxBoxxSettingJsonString = MIVETIA.MaxxClient.Data.DataAccess32.GetMaxxBoxxUserSettings($"{"maxxboxx"}{"Settings"}")
            Return _maxxBoxxSettingJsonString
        End Get
        Set(value As String)
            ' Compared against the cache, which is String.Empty until the first read, so setting
            ' an empty string before any read neither stores nor reinitializes notifications.
            If Not String.Equals(_maxxBoxxSettingJsonString, value) Then
                MIVETIA.MaxxClient.Data.DataAccess32.StoreMaxxBoxxUserSettings($"{"maxxboxx"}{"Settings"}", value)
                ' Notifications are reinitialized only after the new JSON has been stored.
                MaxxBoxxHelper.Current.InitializeNotification()
            End If
            ' Cached even when unchanged.
            _maxxBoxxSettingJsonString = value
        End Set
    End Property


End Class
