Imports System.Collections.ObjectModel
Imports MIVETIA.MaxxClient.Management

Namespace ViewModel
''' <summary>
''' The settings wizard: step 0 connects the SharePoint site with the licence key (validated by
''' LicenseEditing), step 1 chooses the document library and its new root folders (RootFolderCollection);
''' completing sets up the library with those folders and stores the settings and the licence through
''' the data service.
''' </summary>
Public Class OnBoardingViewModel
    Inherits ViewModelBase

    Private _hasChanges As Boolean
    Private _stepIndex As Integer
    Private _licenseKey1 As String = String.Empty
    Private _licenseKey2 As String = String.Empty
    Private _licenseKey3 As String = String.Empty

    Private Sub New(messageService As IMessageService, dataService As IOnBoardingDataService, webApiClient As IWebApiClient)
        Me.MessageService = messageService
        Me.DataService = dataService
        Me.WebApiClient = webApiClient
    End Sub

    ''' <summary>
    ''' Reads the stored settings in the background; a failure goes to onInitializeError.
    ''' </summary>
    Public Shared Function CreateOnBoardingViewModel(messageService As IMessageService, dataService As IOnBoardingDataService, webApiClient As IWebApiClient, onInitializeError As Action(Of Exception)) As OnBoardingViewModel
        Dim viewModel As New OnBoardingViewModel(messageService, dataService, webApiClient)
        viewModel.InitializeAsync(onInitializeError)
        Return viewModel
    End Function

    Private Async Sub InitializeAsync(onInitializeError As Action(Of Exception))
        Try
            Me.IsBusy = True
            Await Me.DataService.ReadSettingsAsync()
            Me.WebApiClient.SetCurrentSettings(Me.Settings)
            Dim key As New LicenseEditing(Me.DataService.LicenseKey)
            Me.LicenseKey1 = key.Part1
            Me.LicenseKey2 = key.Part2
            Me.LicenseKey3 = key.Part3
            Me.RootFolders.Initialize(Me.DataService.DefaultRootFolder, {})
            AddHandler Me.Settings.PropertyChanged, Sub(s, e) Me.HasChanges = True
            Me.HasChanges = False
            OnPropertyChanged(NameOf(Settings))
            OnPropertyChanged(NameOf(IsConnected))
        Catch ex As Exception
            onInitializeError?.Invoke(ex)
        Finally
            Me.IsBusy = False
        End Try
    End Sub

    Public ReadOnly Property MessageService As IMessageService
    Public ReadOnly Property DataService As IOnBoardingDataService
    Public ReadOnly Property WebApiClient As IWebApiClient

    Public ReadOnly Property Settings As ConfigurationSettings
        Get
            Return Me.DataService.Settings
        End Get
    End Property

    ''' <summary>
    ''' True while the stored settings have maxx switched on.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return Me.Settings IsNot Nothing AndAlso Me.Settings.MaxxIsActivated
        End Get
    End Property

    Public Property HasChanges As Boolean
        Get
            Return _hasChanges
        End Get
        Set(value As Boolean)
            SetProperty(_hasChanges, value)
        End Set
    End Property

    Public Property StepIndex As Integer
        Get
            Return _stepIndex
        End Get
        Set(value As Integer)
            SetProperty(_stepIndex, value)
        End Set
    End Property

    Public Property LicenseKey1 As String
        Get
            Return _licenseKey1
        End Get
        Set(value As String)
            If SetProperty(_licenseKey1, value) Then Me.HasChanges = True
        End Set
    End Property

    Public Property LicenseKey2 As String
        Get
            Return _licenseKey2
        End Get
        Set(value As String)
            If SetProperty(_licenseKey2, value) Then Me.HasChanges = True
        End Set
    End Property

    Public Property LicenseKey3 As String
        Get
            Return _licenseKey3
        End Get
        Set(value As String)
            If SetProperty(_licenseKey3, value) Then Me.HasChanges = True
        End Set
    End Property

    ''' <summary>
    ''' The key as LicenseEditing gives it: the three parts of six characters (18 characters).
    ''' </summary>
    Public ReadOnly Property LicenseKey As String
        Get
            Return Me.License.GetLicenseKey()
        End Get
    End Property

    Private Function License() As LicenseEditing
        Return New LicenseEditing(Nothing) With {.Part1 = Me.LicenseKey1, .Part2 = Me.LicenseKey2, .Part3 = Me.LicenseKey3}
    End Function

    Public ReadOnly Property DocumentLibraryNames As New ObservableCollection(Of String)
    Public ReadOnly Property RootFolders As New RootFolderCollection()

    Public Sub StepBack()
        If Me.StepIndex > 0 Then Me.StepIndex -= 1
    End Sub

    ''' <summary>
    ''' Step 0 to 1: the licence key is validated (LicenseEditing's message), the site is checked and
    ''' registered with it, then its libraries and the chosen library's root folders are read.
    ''' </summary>
    Public Async Function StepForwardAsync() As Task
        If Me.StepIndex <> 0 Then Return
        Me.License.ValidateObject()
        If String.IsNullOrWhiteSpace(Me.Settings.SharePointURL) Then Throw New MIVETIAException("Bitte geben Sie die SharePoint-Adresse ein.")
        Try
            Me.IsBusy = True
            Me.WebApiClient.SetCurrentSettings(Me.Settings)
            If Not Await Me.WebApiClient.CheckConnectionAvailabilityAsync(Me.Settings.SharePointURL, Me.LicenseKey) Then
                Throw New MIVETIAException("Die Verbindung ist mit diesem Lizenzschlüssel nicht verfügbar.")
            End If
            Await Me.WebApiClient.RegisterConnectionAsync(Me.Settings.SharePointURL, Me.LicenseKey)
            Me.DocumentLibraryNames.Clear()
            For Each name In Await Me.WebApiClient.GetDocumentLibraryNamesAsync()
                Me.DocumentLibraryNames.Add(name)
            Next
            If Me.DocumentLibraryNames.Contains(Me.Settings.DocumentLibraryName) Then
                Me.RootFolders.Initialize(Me.DataService.DefaultRootFolder, Await Me.WebApiClient.GetDocumentLibraryRootFolderNamesAsync())
            End If
            Me.StepIndex = 1
        Finally
            Me.IsBusy = False
        End Try
    End Function

    ''' <summary>
    ''' Validates the root folders, sets up the library with the new ones, switches maxx on and stores
    ''' the settings with the licence key; only after the site was registered with that key (step 1).
    ''' </summary>
    Public Async Function CompleteOnBoardingAsync() As Task
        If Me.StepIndex <> 1 Then Throw New MIVETIAException("Bitte stellen Sie zuerst die Verbindung zu SharePoint her (Weiter).")
        If String.IsNullOrWhiteSpace(Me.Settings.DocumentLibraryName) Then Throw New MIVETIAException("Bitte wählen Sie eine Bibliothek.")
        Me.RootFolders.ValidateObject()
        Me.WebApiClient.SetCurrentSettings(Me.Settings)
        Await Me.WebApiClient.SiteSetupAsync(New DataContracts.SiteSetup With {.DocumentLibraryName = Me.Settings.DocumentLibraryName, .RootFolderNames = Me.RootFolders.GetRootFolderItems().ToList()})
        Me.Settings.MaxxIsActivated = True
        Await Me.DataService.SaveSettingsCompleteAsync(Me.LicenseKey)
        Me.HasChanges = False
        OnPropertyChanged(NameOf(IsConnected))
    End Function

    ''' <summary>
    ''' Nothing while no connection exists.
    ''' </summary>
    Public Function CreateDisconnectViewModel() As DisconnectViewModel
        If Not Me.IsConnected Then Return Nothing
        Return New DisconnectViewModel(Me)
    End Function

    Friend Sub OnDisconnected()
        Me.StepIndex = 0
        Me.HasChanges = False
        OnPropertyChanged(NameOf(IsConnected))
    End Sub
End Class

''' <summary>
''' Removes the site's connection with the stored licence and switches maxx off.
''' </summary>
Public Class DisconnectViewModel
    Inherits ViewModelBase

    Private ReadOnly _onBoarding As OnBoardingViewModel

    Friend Sub New(onBoarding As OnBoardingViewModel)
        _onBoarding = onBoarding
    End Sub

    Public ReadOnly Property SharePointURL As String
        Get
            Return _onBoarding.Settings.SharePointURL
        End Get
    End Property

    Public Async Function DisconnectAsync() As Task
        Try
            Me.IsBusy = True
            Await _onBoarding.WebApiClient.UnregisterConnectionAsync(_onBoarding.Settings.SharePointURL, _onBoarding.DataService.LicenseKey)
            _onBoarding.Settings.MaxxIsActivated = False
            Await _onBoarding.DataService.SaveSettingsDisconnectAsync()
            _onBoarding.OnDisconnected()
        Finally
            Me.IsBusy = False
        End Try
    End Function
End Class
End Namespace
