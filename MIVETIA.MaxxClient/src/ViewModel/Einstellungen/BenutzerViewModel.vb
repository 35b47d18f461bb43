' Drives the user-settings window around a UserConfigViewModel. SaveCloseCommand saves and then
' closes with False, while CloseCommand closes with True. Either way, the Closing handler asks for
' confirmation while the user collection has unsaved changes and cancels the close unless the
' answer is Yes.
Imports System.ComponentModel
Imports System.Windows

Namespace ViewModel.Einstellungen
Public Class BenutzerViewModel
    Inherits ViewModelBase

    Public Sub New(UserConfig As UserConfigViewModel)
        _UserConfig = UserConfig
    End Sub

    Private Sub BenutzerViewModel_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        ' A missing config or user collection counts as no changes, so the window closes without
        ' asking.
        If Me.UserConfig?.UserCollection IsNot Nothing AndAlso Me.UserConfig.UserCollection.HasChanges = True Then
            ' Cancel is True for every answer except Yes, which keeps the window open.
            e.Cancel = (System.Windows.MessageBox.Show("Wollen Sie wirklich ohne Speichern beenden?",
                                        "maxx", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes)
        End If
    End Sub

    Public Property SaveCloseCommand As New Command(AddressOf SaveCloseDelegate)
    Public Property CloseCommand As New Command(Sub()
                                                    Me.Close(True)
                                                End Sub)

    Private _UserConfig As UserConfigViewModel = Nothing
    Public ReadOnly Property UserConfig As UserConfigViewModel
        Get
            Return _UserConfig
        End Get
    End Property

    ''' <summary>
    ''' Close(False) runs only after SaveAsync finishes without an exception. On failure the window
    ''' stays open and the error is shown, since an Async Sub cannot pass it on to a caller.
    ''' </summary>
    Private Async Sub SaveCloseDelegate()
        Try
            Await Me.UserConfig.SaveAsync()
            Me.Close(False)
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

End Class
End Namespace
