' Loads the server's user groups into a change-tracked list for configuration and saves the
' selected ones back. The constructor is private, so instances come only from the two factories.
' The synchronous factory returns at once while InitializeAsync runs on the thread pool and
' reports errors through the callback; the async factory awaits it. UserGroups stays Nothing until
' InitializeAsync has finished, so SaveAsync must come after it. Both operations set IsBusy while
' running and clear it in Finally, even on failure.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports MIVETIA.MaxxClient.Caching
Imports MIVETIA.MaxxClient.Management.UserGroup
Imports MIVETIA.WPF.Commands

Namespace ViewModel
    Public Class UserGroupConfigViewModel
        Inherits ConfigViewModelBase

        Private _userGroups As ObjectList(Of MaxxUserGroup) = Nothing
        Private _DataService As IDataService = Nothing

        ''' <summary>
        ''' Creates a new instance of <see cref="UserGroupConfigViewModel"/>
        ''' </summary>
        Public Shared Function CreateUserGroupConfigViewModel(webApiClient As IWebApiClient, dataService As IDataService, exceptionCallback As Action(Of Exception)) As UserGroupConfigViewModel
            Dim userGroupsViewModel As New UserGroupConfigViewModel(webApiClient, dataService)
            ' The task is not awaited, so the caller gets the view model before loading ends;
            ' InitializeCompleted shows when it is ready.
            System.Threading.Tasks.Task.Run(
                Async Function()
                    Try
                        Await userGroupsViewModel.InitializeAsync()
                    Catch ex As Exception
                        ' Without this, exceptions would be lost in the unobserved task.
                        exceptionCallback.Invoke(ex)
                    End Try
                End Function)
            Return userGroupsViewModel
        End Function

        Private Sub New(webApiClient As IWebApiClient, dataService As IDataService)
            ' The program key and database GUID are read from the data service once, at
            ' construction.
            MyBase.New(webApiClient, dataService.ProgramKey, dataService.DatabaseGuid)
            _DataService = dataService
        End Sub

#Region "Properties Public"

        ''' <summary>
        ''' Gets a collection of <see cref="MaxxUserGroup"/>
        ''' </summary>
        Public ReadOnly Property UserGroups As ObjectList(Of MaxxUserGroup)
            Get
                Return _userGroups
            End Get
        End Property

#End Region

#Region "Properties Private"

        Private ReadOnly Property DataService As IDataService
            Get
                Return _DataService
            End Get
        End Property

#End Region

#Region "Methods Public"

        ''' <summary>
        ''' Creates a new instance of <see cref="UserGroupConfigViewModel"/>
        ''' </summary>
        Public Shared Async Function CreateUserGroupConfigViewModelAsync(webApiClient As IWebApiClient, dataService As IDataService) As Threading.Tasks.Task(Of UserGroupConfigViewModel)
            Dim userGroupsViewModel As New UserGroupConfigViewModel(webApiClient, dataService)
            Await userGroupsViewModel.InitializeAsync()
            Return userGroupsViewModel
        End Function

        ''' <summary>
        ''' Saves the current state of <see cref="UserGroups"/> to the server
        ''' </summary>
        Public Async Function SaveAsync() As Threading.Tasks.Task
            Try
                IsBusy = True
                ' Runs before any server call, so if it throws nothing is stored.
                UserGroups.ValidateObject()
                ' Only the ObjectIds of selected groups are sent, not the group objects.
                Await WebApiClient.StoreUserGroups((From g In UserGroups Where g.Selected Select g.ObjectId))
                ' Changes are committed only after the store succeeds; if it throws, they stay
                ' pending.
                UserGroups.ChangeTracking.ApplyChanges()
                ' Cached user group info is reset after saving so later reads do not see the old
                ' groups.
                Cache.ResetUserGroupInfo()
            Finally
                IsBusy = False
            End Try
        End Function

#End Region

#Region "Methods Private"

        Private Async Function InitializeAsync() As Threading.Tasks.Task
            Try
                IsBusy = True
                ' Must come first because its Settings are handed to the web client before the
                ' request.
                Await DataService.InitializeAsync()
                WebApiClient.SetCurrentSettings(DataService.Settings)
                Dim userGroups = Await WebApiClient.GetUserGroupInfos(False)
                ' Each server info is wrapped in a MaxxUserGroup, and the property name is passed
                ' for notification.
                SetProperty(_userGroups, New ObjectList(Of MaxxUserGroup)(From g In userGroups Select New MaxxUserGroup(g)), NameOf(UserGroups))
                ' Tracking starts after loading, so the loaded state is the baseline rather than a
                ' change.
                Me.UserGroups.ChangeTracking.BeginTracking()
                ' Reached only when every step succeeded; an exception skips it.
                InitializeCompleted = True
            Finally
                IsBusy = False
            End Try
        End Function

#End Region

    End Class


End Namespace
