' Gives a COM host four entry points, each of which opens one settings dialog: categories,
' onboarding, users or user groups. Every entry point follows the same order: set a wait cursor,
' call Initialize with the host object, build a WebApiClient and the dialog's view model, clear
' the cursor, then show the dialog with the host's main-window handle. Initialize captures the
' calling thread's dispatcher and the host object and hands the host's database settings to a
' Settings32 instance, so it must run before any other call back into the host. Every later host
' call is late-bound through CallByName and runs through that dispatcher. A failure, whether
' thrown or reported through a view model's error callback, goes to
' CloseMaxxWindowOnInitializeFailure.
Imports System.Runtime.InteropServices
Imports System.Windows.Input
Imports MIVETIA.Base

<Guid("5F39EE69-CFF4-4DC8-8D7E-9829D14D9C0D")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class DialogHelper

    ''' <summary>
    ''' Created by the first Initialize that has a host object and reused by later dialogs from this
    ''' instance.
    ''' </summary>
    Private _settings32 As Data.Settings32 = Nothing
    ''' <summary>
    ''' Nothing here turns off every call back into the host, including settings loading, the
    ''' window-handle lookup and the close request.
    ''' </summary>
    Private _maxx32 As Object = Nothing
    ''' <summary>
    ''' The dispatcher of the thread that last called a Show method; host calls are sent through it.
    ''' </summary>
    Private _currentDispatcher As System.Windows.Threading.Dispatcher

    Private ReadOnly Property Maxx32() As Object
        Get
            Return _maxx32
        End Get
    End Property

    Public ReadOnly Property CurrentDispatcher() As System.Windows.Threading.Dispatcher
        Get
            Return _currentDispatcher
        End Get
    End Property

    Public Sub ShowKategorien(ByVal maxx32 As Object)
        Try
            Mouse.OverrideCursor = Cursors.Wait

            Initialize(maxx32)


            Dim objWebApiClient = New WebApiClient(Data.DataAccess32.GetMaxxSettings(), DataContracts.ProgramKey.Maxx, Data.DataAccess32.GetDatabaseGuid)
            Dim keywordConfigViewModel As ViewModel.KeywordConfigViewModel = ViewModel.KeywordConfigViewModel.CreateKeywordConfigViewModel(objWebApiClient, New DataService, New MessageService,
                Sub(ex)
                    CloseMaxxWindowOnInitializeFailure(ex)
                End Sub)

            ' The cursor is cleared before the dialog opens so the dialog does not appear under
            ' the wait cursor; on failure, CloseMaxxWindowOnInitializeFailure clears it instead.
            Mouse.OverrideCursor = Nothing

            UIFunction.ShowDialog(
                New MIVETIA.MaxxClient.ViewModel.Einstellungen.KategorienViewModel(keywordConfigViewModel),
                "maxx-Kategorien", False, String.Empty, Nothing, Nothing, Nothing,
                FaktMainWindow_hWnd)


        Catch ex As Exception
            CloseMaxxWindowOnInitializeFailure(ex)
        End Try
    End Sub

    Public Sub ShowOnBoardingEinstellungen(ByVal maxx32 As Object)
        Try
            Mouse.OverrideCursor = Cursors.Wait

            Initialize(maxx32)

            Dim notificationDataService = New OnBoardingDataService
            ' This client is built from the onboarding data service's DatabaseGuid rather than
            ' from the Maxx settings the other dialogs use, and the main view model below also
            ' receives the host window handle.
            Dim onBoardingViewModel As ViewModel.OnBoardingViewModel = ViewModel.OnBoardingViewModel.CreateOnBoardingViewModel(New MessageService, notificationDataService, New WebApiClient(DataContracts.ProgramKey.Maxx, notificationDataService.DatabaseGuid),
                Sub(ex)
                    CloseMaxxWindowOnInitializeFailure(ex)
                End Sub)

            Mouse.OverrideCursor = Nothing

            UIFunction.ShowDialog(
                New ViewModel.Einstellungen.OnBoardingMainViewModel(onBoardingViewModel, FaktMainWindow_hWnd),
                "maxx-Einstellungen", False, String.Empty, Nothing, Nothing, Nothing,
                FaktMainWindow_hWnd)

        Catch ex As Exception
            CloseMaxxWindowOnInitializeFailure(ex)
        End Try
    End Sub

    Public Sub ShowBenutzer(ByVal maxx32 As Object)
        Try
            Mouse.OverrideCursor = Cursors.Wait

            Initialize(maxx32)

            Dim objWebApiClient = New WebApiClient(Data.DataAccess32.GetMaxxSettings(), DataContracts.ProgramKey.Maxx, Data.DataAccess32.GetDatabaseGuid)
            ' The view model receives ProgramKey.Fakt and the licence from DataAccess32, while its
            ' client is keyed to ProgramKey.Maxx.
            Dim userConfigViewModel As ViewModel.UserConfigViewModel = ViewModel.UserConfigViewModel.CreateUserConfigViewModel(objWebApiClient, DataContracts.ProgramKey.Fakt, Data.DataAccess32.GetDatabaseGuid, Data.DataAccess32.GetLicense, Sub(ex)
                                                                                                                                                                                                                                               CloseMaxxWindowOnInitializeFailure(ex)
                                                                                                                                                                                                                                           End Sub)

            Mouse.OverrideCursor = Nothing

            UIFunction.ShowDialog(
                New MIVETIA.MaxxClient.ViewModel.Einstellungen.BenutzerViewModel(userConfigViewModel),
                "maxx-Benutzer", False, String.Empty, Nothing, Nothing, Nothing,
                FaktMainWindow_hWnd)

        Catch ex As Exception
            CloseMaxxWindowOnInitializeFailure(ex)
        End Try
    End Sub

    Public Sub ShowBenutzergruppen(ByVal maxx32 As Object)
        Try
            Mouse.OverrideCursor = Cursors.Wait

            Initialize(maxx32)
            Dim objWebApiClient = New WebApiClient(Data.DataAccess32.GetMaxxSettings(), DataContracts.ProgramKey.Maxx, Data.DataAccess32.GetDatabaseGuid)
            Dim userGroupConfigViewModel As ViewModel.UserGroupConfigViewModel = ViewModel.UserGroupConfigViewModel.CreateUserGroupConfigViewModel(objWebApiClient, New DataService,
                Sub(ex)
                    CloseMaxxWindowOnInitializeFailure(ex)
                End Sub)

            Mouse.OverrideCursor = Nothing

            UIFunction.ShowDialog(
            New MIVETIA.MaxxClient.ViewModel.Einstellungen.BenutzergruppenViewModel(userGroupConfigViewModel),
                "maxx-Benutzergruppen", False, String.Empty, Nothing, Nothing, Nothing,
                FaktMainWindow_hWnd)

        Catch ex As Exception
            CloseMaxxWindowOnInitializeFailure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs at the start of every dialog, so database settings are reloaded each time.
    ''' Dispatcher.CurrentDispatcher returns the calling thread's dispatcher and creates one if the
    ''' thread has none.
    ''' </summary>
    Private Sub Initialize(ByVal maxx32 As Object)
        _currentDispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
        _maxx32 = maxx32
        InitializeDatabaseSettings()
    End Sub

    ''' <summary>
    ''' Nothing when no host object was passed. Otherwise the host is queried on every read; a VB6
    ''' Long (Int32) and a 64-bit handle both convert.
    ''' </summary>
    Private ReadOnly Property FaktMainWindow_hWnd() As IntPtr?
        Get
            Dim E_hWnd As IntPtr? = Nothing
            If Maxx32 IsNot Nothing Then
                ' Invoke blocks until the host getter has run on the captured dispatcher's thread,
                ' and any error from the host surfaces here and reaches the calling Show method's
                ' Catch.
                _currentDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, Sub()
                                                                                                  E_hWnd = New IntPtr(CLng(CallByName(Maxx32, "FaktMainWindow_hWnd", CallType.Get)))
                                                                                              End Sub)
            End If
            Return E_hWnd
        End Get
    End Property

    Private Sub InitializeDatabaseSettings()
        If Maxx32 IsNot Nothing Then
            If _settings32 Is Nothing Then _settings32 = New Data.Settings32
            Dim objDatabaseSettings As Data.Settings32_DTO = Nothing
            _currentDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, Sub()
                                                                                              ' The host must return a Settings32_DTO: any other
                                                                                              ' object fails this cast, and Nothing fails at the
                                                                                              ' UseSQLServer read below, and both end in the Show
                                                                                              ' method's failure handling.
                                                                                              objDatabaseSettings = CType(CallByName(Maxx32, "GetDatabaseSettings", CallType.Method), Data.Settings32_DTO)
                                                                                          End Sub)


            If objDatabaseSettings.UseSQLServer Then
                ' The argument orders differ: the SQL call takes server, user, password, database,
                ' user database and user ID, while the JET call takes file, user ID and user file.
                _settings32.InitialzeSQLDatabase(objDatabaseSettings.SQLServerName, objDatabaseSettings.SQLUserName, objDatabaseSettings.SQLUserPassword, objDatabaseSettings.SQLDatabaseName, objDatabaseSettings.SQLDatabaseNameBenutzer, objDatabaseSettings.BenutzerID)
            Else
                _settings32.InitialzeJETDatabase(objDatabaseSettings.JETFileName, objDatabaseSettings.BenutzerID, objDatabaseSettings.JETFileNameBenutzer)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the cursor first so the error is not shown under the wait cursor. An authentication
    ''' the user cancelled is not reported, but it still closes the host window.
    ''' </summary>
    Private Sub CloseMaxxWindowOnInitializeFailure(ex As Exception)
        Mouse.OverrideCursor = Nothing

        If Not DocumentListUserControl.IsUserCanceledAuthenticationException(ex) Then
            UIFunction.ShowException(ex)
        End If

        If Maxx32 IsNot Nothing Then
            _currentDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, Sub()
                                                                                              CallByName(Maxx32, "CloseMaxxWindowOnInitializeFailure", CallType.Method)
                                                                                          End Sub)
        End If
    End Sub

End Class
