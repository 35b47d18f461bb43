' Holds a database's user list and license info for editing. A factory builds the view model and
' runs InitializeAsync, which fetches both from the web API, and SaveAsync writes the edited user
' names back. CreateUserConfigViewModel returns at once, initializes on the thread pool and passes
' any failure to the callback. CreateUserConfigViewModelAsync awaits initialization and lets
' failures propagate. UserCollection stays Nothing until initialization succeeds, so SaveAsync
' needs it to have finished.
Imports MIVETIA.MaxxClient.Management.User
Imports MIVETIA.MaxxClient.Caching
Imports MIVETIA.MaxxClient.DataContracts

Namespace ViewModel
  Public Class UserConfigViewModel
    Inherits ConfigViewModelBase

    Public Shared Function CreateUserConfigViewModel(webApiClient As IWebApiClient, programKey As DataContracts.ProgramKey, databaseGuid As Guid, licenseKey As String, exceptionCallback As System.Action(Of System.Exception)) As UserConfigViewModel
      Dim viewModel = New UserConfigViewModel(webApiClient, programKey, databaseGuid, licenseKey)
      Task.Run(Async Function()
                 Try
                   Await viewModel.InitializeAsync
                 Catch ex As Exception
                   exceptionCallback.Invoke(ex)
                 End Try
               End Function)
      Return viewModel
    End Function

    Private Sub New(apiClient As IWebApiClient, key As ProgramKey, databaseGuid As Guid, licenseKeyValue As String)
      MyBase.New(apiClient, key, databaseGuid)
      _LicenseKey = licenseKeyValue
    End Sub

    Private _LicenseKey As String = Nothing

    Public ReadOnly Property LicenseKey As String
      Get
        Return _LicenseKey
      End Get
    End Property

    Private _licenseInfo As LicenseInfo

    Public ReadOnly Property LicenseInfo As LicenseInfo
      Get
        Return _licenseInfo
      End Get
    End Property

    Private _userCollection As MaxxUserCollection = Nothing

    Public ReadOnly Property UserCollection As MaxxUserCollection
      Get
        Return _userCollection
      End Get
    End Property

    Public Shared Async Function CreateUserConfigViewModelAsync(webApiClient As IWebApiClient, programKey As DataContracts.ProgramKey, databaseGuid As Guid, licenseKey As String) As Task(Of UserConfigViewModel)
      Dim viewModel = New UserConfigViewModel(webApiClient, programKey, databaseGuid, licenseKey)
      Await viewModel.InitializeAsync
      Return viewModel
    End Function

    Private Async Function InitializeAsync() As Task
      Try
        IsBusy = True

        Dim getLicenseInfoTask = WebApiClient.GetLicenseInfoAsync(LicenseKey)
        Dim getUsersTask = WebApiClient.GetUsersAsync(LicenseKey)

        ' Both requests run concurrently. If either fails, WhenAll throws, which leaves both
        ' properties unset and InitializeCompleted false.
        Await Task.WhenAll(getLicenseInfoTask, getUsersTask)

        ' LicenseInfo must be set first, because the user collection is built from Me.LicenseInfo.
        SetProperty(Me._licenseInfo, getLicenseInfoTask.Result, NameOf(LicenseInfo))
        SetProperty(Me._userCollection, New MaxxUserCollection(getUsersTask.Result, Me.LicenseInfo), NameOf(UserCollection))
        ' Tracking begins only once the loaded collection is in place; SaveAsync later calls
        ' ApplyChanges on this same tracker.
        UserCollection.ChangeTracking.BeginTracking()
        InitializeCompleted = True
      Finally
        IsBusy = False
      End Try
    End Function

    Public Async Function SaveAsync() As Task

      Try
        IsBusy = True
        UserCollection.ValidateObject()
        Await WebApiClient.StoreUsersAsync(LicenseKey, UserCollection.GetUserNames())
        ' Changes are applied and the user cache reset only after the store succeeds. A validation
        ' or store failure skips both and propagates to the caller.
        UserCollection.ChangeTracking.ApplyChanges()
        Cache.ResetUserInfo()

      Finally
        IsBusy = False
      End Try
    End Function
  End Class
End Namespace
