' Holds one shared notification state for the document list, which hosts reach through Current.
' InitializeNotification reads the stored settings JSON and gives the list view model the stored
' ShowNewDocumentsDelegate only when the JSON's NotificationIsEnabled flag is true; otherwise it
' clears the delegate. DocumentListViewModel must be set before InitializeNotification is called,
' because that method uses it without a null check.
Option Strict On
Option Explicit On

Imports MIVETIA.MaxxClient.ViewModel
Imports MIVETIA.MaxxClient.DataContracts
Public Class MaxxBoxxHelper : Inherits BindingObjectBase
    Public Shared ReadOnly Current As New MaxxBoxxHelper

    ''' <summary>
    ''' Private constructor: Current is the only instance.
    ''' </summary>
    Private Sub New()
        Me.ShowNewDocumentsDelegate = Nothing
    End Sub

    Public Property ShowNewDocumentsDelegate() As DocumentListViewModel.ShowNewDocuments

    Public Sub ResetMaxxBoxx()
        If Me.DocumentListViewModel IsNot Nothing Then
            ' The list is disposed before it is dropped, so the later change to
            ' NotificationIsEnabled finds no list, and only the change callback runs.
            Me.DocumentListViewModel.Dispose()
            Me.DocumentListViewModel = Nothing
        End If
        Me.NotificationIsEnabled = False
    End Sub

    Public Sub InitializeNotification()

        Dim strValue As String = Data.DataAccess32.GetMaxxBoxxUserSettings($"{"maxxboxx"}{"Settings"}")

        If Not String.IsNullOrEmpty(strValue) Then
            Dim maxxBoxx As Boxx.MaxxBoxxSetting = Boxx.MaxxBoxxSetting.FromJsonString(strValue)
            If maxxBoxx.NotificationIsEnabled Then
                Me.DocumentListViewModel.ShowNewDocumentsDelegate = Me.ShowNewDocumentsDelegate
                Me.NotificationIsEnabled = True
            Else
                Me.DocumentListViewModel.ShowNewDocumentsDelegate = Nothing
                Me.NotificationIsEnabled = False
            End If
        Else
            Me.DocumentListViewModel.ShowNewDocumentsDelegate = Nothing
            Me.NotificationIsEnabled = False
        End If
    End Sub


    Public Delegate Sub NotificationIsEnabledChanged()
    Public Property NotificationIsEnabledChangedDelegate As NotificationIsEnabledChanged

    Private _booNotificationIsEnabled As Boolean
    Public Property NotificationIsEnabled() As Boolean
        Get
            Return _booNotificationIsEnabled
        End Get
        Set(value As Boolean)
            ' SetProperty reports whether the value actually changed. When it did not, neither the
            ' list nor the callback is touched, so repeated False assignments raise nothing.
            Dim propertyChanged As Boolean = SetProperty(_booNotificationIsEnabled, value, "NotificationIsEnabled")
            If propertyChanged Then
                If Not value AndAlso Me.DocumentListViewModel IsNot Nothing Then
                    Me.DocumentListViewModel.ShowNewDocumentsDelegate = Nothing
                End If

                If Me.NotificationIsEnabledChangedDelegate IsNot Nothing Then
                    Me.NotificationIsEnabledChangedDelegate.Invoke()
                End If

            End If
        End Set
    End Property

    Public Property DocumentListViewModel As DocumentListViewModel(Of DocumentListClientSettings)
End Class
