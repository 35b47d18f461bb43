' Drives the user-group settings window around a UserGroupConfigViewModel. SaveCloseCommand saves
' and then closes with False, while CloseCommand closes with True. When the groups have unsaved
' changes, closing asks for confirmation and is cancelled unless the user answers Yes.
Imports System.ComponentModel
Imports System.Windows

Namespace ViewModel.Einstellungen

Public Class BenutzergruppenViewModel
    Inherits ViewModelBase

    Public Sub New(UserGroupConfig As UserGroupConfigViewModel)
        _UserGroupConfig = UserGroupConfig
    End Sub

    Private Sub BenutzergruppenViewModel_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        ' The null-conditional chain yields Nothing when the config or the groups are missing.
        ' If(..., False) turns that into False, so the window then closes without a prompt.
        If If(Me.UserGroupConfig?.UserGroups?.HasChanges, False) Then
            e.Cancel = (System.Windows.MessageBox.Show("Wollen Sie wirklich ohne Speichern beenden?",
                                        "maxx", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes)
        End If
    End Sub

    Public Property SaveCloseCommand As New Command(AddressOf SaveCloseDelegate)
    Public Property CloseCommand As New Command(Sub()
                                                    Me.Close(True)
                                                End Sub)

    Private _UserGroupConfig As UserGroupConfigViewModel = Nothing
    Public ReadOnly Property UserGroupConfig As UserGroupConfigViewModel
        Get
            Return _UserGroupConfig
        End Get
    End Property

    ''' <summary>
    ''' The window closes only after SaveAsync completes. Any exception leaves it open and is shown
    ''' here, because this Async Sub has no caller to catch it.
    ''' </summary>
    Private Async Sub SaveCloseDelegate()
        Try
            Await Me.UserGroupConfig.SaveAsync()
            Me.Close(False)
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

End Class
End Namespace
