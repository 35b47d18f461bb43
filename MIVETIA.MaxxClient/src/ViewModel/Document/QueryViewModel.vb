' Backs a document search panel by keeping its contact and product selection in step with the
' DocumentQuery of the parent DocumentListViewModel. Init seeds KontaktInfo and ProduktInfo from
' the data service's current contact and product, subscribes to the parent's PropertyChanged and
' wires the Enter key to the refresh delegate. Each time the parent reports a new DocumentLibrary,
' the panel subscribes to that library's query and re-raises DocumentQuery and FilterSetting.
' Query changes clear the local contact or product when the query's item becomes Nothing. The
' search commands fill the query through host-supplied lookup delegates, and OnDisposing removes
' both subscriptions.
Imports System.ComponentModel
Imports MIVETIA.MaxxClient.DataContracts

Namespace ViewModel.Document
Public Class QueryViewModel
    Inherits ListViewModelBase

    Sub New(DocumentListViewModel As DocumentListViewModel, Boxx As Boolean)
        MyBase.New(DocumentListViewModel, Boxx)
        Init()
    End Sub

    Private _clientSettings As IClientSettings = Nothing

    Private Sub Init()
        ' The matching RemoveHandler is in OnDisposing, so the parent does not keep calling this
        ' instance after disposal.
        AddHandler Me.DocumentListViewModel.PropertyChanged, AddressOf DocumentListViewModel_PropertyChanged
        If Me.DocumentListViewModel.DataService.CurrentKontakt IsNot Nothing Then
            Me.KontaktInfo = Me.DocumentListViewModel.DataService.CurrentKontakt
            ' KontaktRemoveable starts True and is set to False only here, when the data service
            ' already had a current contact; nothing in this class sets it back.
            SetProperty(_kontaktRemoveable, False, NameOf(KontaktRemoveable))
        End If

        If Me.DocumentListViewModel.DataService.CurrentProdukt IsNot Nothing Then
            Me.ProduktInfo = Me.DocumentListViewModel.DataService.CurrentProdukt
            ' As with the contact, ProduktRemoveable turns False only when a current product was
            ' preset, and it stays False.
            SetProperty(_produktRemoveable, False, NameOf(ProduktRemoveable))
        End If

        ' RefreshListeEnter must be assigned before Enter is pressed, because RefreshDokumente
        ' invokes it without a null check.
        Me.EnterKeyDown = AddressOf RefreshDokumente
    End Sub

    Private Sub RefreshDokumente()
        Me.RefreshListeEnter.Invoke()
    End Sub


    Private Sub RemoveAllSelectedDelegate()
        ' The command parameter names the list whose entries are deselected; any other value,
        ' including none, leaves every selection unchanged.
        Select Case CStr(Me.RemoveAllSelectedCommand.Parameter)
            Case "Keywords"
                For Each keywords In Me.DocumentListViewModel.DocumentLibrary.DocumentQuery.Keywords
                    keywords.Selektiert = False
                Next
            Case "AssignedTo"
                For Each geaendertVon In Me.DocumentListViewModel.DocumentLibrary.DocumentQuery.AssignedTo
                    geaendertVon.Selektiert = False
                Next
            Case "State"
                For Each status In Me.DocumentListViewModel.DocumentLibrary.DocumentQuery.State
                    status.Selektiert = False
                Next
        End Select
    End Sub

    Private Sub DocumentListViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only a DocumentLibrary change matters here, because DocumentQuery and FilterSetting are
        ' both derived from the current library.
        If e.PropertyName.Equals("DocumentLibrary") Then
            If Me.DocumentListViewModel.DocumentLibrary IsNot Nothing Then
                ' Subscribing to each newly loaded library's query is what routes its KontaktItem,
                ' ProduktItem and Content changes into DocumentQuery_PropertyChanged.
                AddHandler Me.DocumentListViewModel.DocumentLibrary.DocumentQuery.PropertyChanged, AddressOf DocumentQuery_PropertyChanged
            End If
            ' The search fields take the query first, then the filter setting (FilterUserControl's order).
            OnPropertyChanged(NameOf(DocumentQuery))
            OnPropertyChanged(NameOf(FilterSetting))
        End If
    End Sub

    Private Sub DocumentQuery_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' When the query's contact item becomes Nothing, for example after RemoveKontaktDelegate,
        ' the displayed KontaktInfo is cleared too. The IsNot Nothing test skips the set when it
        ' is already empty.
        If e.PropertyName.Equals("KontaktItem") Then
            'Kontaktsuche
            If Me.DocumentListViewModel.DocumentLibrary.DocumentQuery.KontaktItem Is Nothing AndAlso Me.KontaktInfo IsNot Nothing Then
                Me.KontaktInfo = Nothing
            End If
        ElseIf e.PropertyName.Equals("ProduktItem") Then
            'Produktsuche
            If Me.DocumentListViewModel.DocumentLibrary.DocumentQuery.ProduktItem Is Nothing AndAlso Me.ProduktInfo IsNot Nothing Then
                Me.ProduktInfo = Nothing
            End If
        End If

        ' A change to Content or ContentIsEnabled hands the whole query to the client settings so
        ' the hit-highlight summary column can be shown or hidden. When ClientSettings is Nothing,
        ' the call is skipped.
        If e.PropertyName.Equals("Content") Or e.PropertyName.Equals("ContentIsEnabled") Then
            Me.ClientSettings?.SetColumnHitHighlightedSummaryVisibility(Me.DocumentListViewModel.DocumentLibrary.DocumentQuery)
        End If

    End Sub

    ''' <summary>
    ''' The search fields' Source and FilterSettings: the filter setting is handed on only once the
    ''' query exists, as FilterUserControl builds its fields from Source as it is then.
    ''' </summary>
    Public ReadOnly Property DocumentQuery As Object
        Get
            ' Returns Nothing while no DocumentLibrary is loaded.
            Return Me.DocumentListViewModel.DocumentLibrary?.DocumentQuery
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when either the query or the client settings are missing, so both must exist
    ''' before a filter setting is exposed.
    ''' </summary>
    Public ReadOnly Property FilterSetting As Filter.FilterSetting
        Get
            Return If(Me.DocumentQuery Is Nothing, Nothing, Me.ClientSettings?.FilterSetting)
        End Get
    End Property

    Public Delegate Function GetKontaktInfo() As KontaktInfo
    ''' <summary>
    ''' Set by the host. If it is left Nothing, KontaktsucheCommand shows an error instead of
    ''' searching.
    ''' </summary>
    Public Property GetKontaktInfoDelegate As GetKontaktInfo = Nothing

    ''' <summary>
    ''' Clears the display and the query together. If the query reports the KontaktItem change,
    ''' DocumentQuery_PropertyChanged then finds KontaktInfo already Nothing and does nothing.
    ''' </summary>
    Private Sub RemoveKontaktDelegate()
        Me.KontaktInfo = Nothing
        Me.DocumentListViewModel.DocumentLibrary.DocumentQuery.KontaktItem = Nothing
    End Sub

    Public Delegate Function GetProduktInfo() As ProduktInfo
    Public Property GetProduktInfoDelegate As GetProduktInfo = Nothing

    Private Sub RemoveProduktDelegate()
        Me.ProduktInfo = Nothing
        Me.DocumentListViewModel.DocumentLibrary.DocumentQuery.ProduktItem = Nothing
    End Sub

    ''' <summary>
    ''' The null checks let disposal run even when no library or query was ever loaded, and both
    ''' handlers are removed before the base disposal runs.
    ''' </summary>
    Protected Overrides Sub OnDisposing()
        If Me.DocumentListViewModel IsNot Nothing Then
            RemoveHandler Me.DocumentListViewModel.PropertyChanged, AddressOf DocumentListViewModel_PropertyChanged
        End If
        If Me.DocumentListViewModel IsNot Nothing AndAlso Me.DocumentListViewModel.DocumentLibrary IsNot Nothing AndAlso Me.DocumentListViewModel.DocumentLibrary.DocumentQuery IsNot Nothing Then
            RemoveHandler Me.DocumentListViewModel.DocumentLibrary.DocumentQuery.PropertyChanged, AddressOf DocumentQuery_PropertyChanged
        End If

        MyBase.OnDisposing()
    End Sub


    Public Property RefreshListeEnter As RefreshListeEnterDelegate
    ''' <summary>
    ''' Bound with a string parameter of "Keywords", "AssignedTo" or "State"; see
    ''' RemoveAllSelectedDelegate.
    ''' </summary>
    Public Property RemoveAllSelectedCommand As New Command(AddressOf RemoveAllSelectedDelegate)

    Public Property KontaktsucheCommand As New Command(AddressOf KontaktsucheDelegate)
    Public Property ProduktsucheCommand As New Command(AddressOf ProduktsucheDelegate)

    Private _kontaktRemoveable As Boolean = True
    Public ReadOnly Property KontaktRemoveable As Boolean
        Get
            Return _kontaktRemoveable
        End Get
    End Property

    Private _produktRemoveable As Boolean = True
    Public ReadOnly Property ProduktRemoveable As Boolean
        Get
            Return _produktRemoveable
        End Get
    End Property

    Public Property RemoveKontaktCommand As New Command(AddressOf RemoveKontaktDelegate)

    Private _kontaktInfo As KontaktInfo = Nothing
    Public Property KontaktInfo As KontaktInfo
        Get
            Return _kontaktInfo
        End Get
        Set(value As KontaktInfo)
            SetProperty(_kontaktInfo, value, NameOf(KontaktInfo))
        End Set
    End Property

    Public Property RemoveProduktCommand As New Command(AddressOf RemoveProduktDelegate)

    Private _produktInfo As ProduktInfo = Nothing
    Public Property ProduktInfo As ProduktInfo
        Get
            Return _produktInfo
        End Get
        Set(value As ProduktInfo)
            SetProperty(_produktInfo, value, NameOf(ProduktInfo))
        End Set
    End Property

    ''' <summary>
    ''' An Async Sub has no caller to receive errors, so every failure, including a missing lookup
    ''' delegate, is caught and shown here. KontaktInfo takes the lookup result even when it is
    ''' Nothing, which clears the display but leaves the query's contact as it was. Only a
    ''' non-Nothing result is passed on to the list view model.
    ''' </summary>
    Private Async Sub KontaktsucheDelegate()
        Try
            If Me.GetKontaktInfoDelegate Is Nothing Then
                Throw New MIVETIAException("Kontaktsuche in diesem Programm nicht möglich.")
            End If
            Me.KontaktInfo = Me.GetKontaktInfoDelegate.Invoke()
            If Me.KontaktInfo IsNot Nothing Then
                Await Me.DocumentListViewModel.SetQueryParameterKontaktAsync(Me.KontaktInfo)
            End If
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors KontaktsucheDelegate: a missing lookup raises a MIVETIAException that is then shown.
    ''' A Nothing result clears ProduktInfo without touching the query.
    ''' </summary>
    Private Async Sub ProduktsucheDelegate()
        Try
            If Me.GetProduktInfoDelegate Is Nothing Then
                Throw New MIVETIAException("Produktsuche in diesem Programm nicht möglich.")
            End If
            Me.ProduktInfo = Me.GetProduktInfoDelegate.Invoke()
            If Me.ProduktInfo IsNot Nothing Then
                Await Me.DocumentListViewModel.SetQueryParameterProduktAsync(Me.ProduktInfo)
            End If
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    Public Delegate Sub RefreshListeEnterDelegate()

End Class
End Namespace
