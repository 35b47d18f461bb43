' Backs a keyword category editor around the KeywordConfigViewModel it is given. Delete removes
' the selected keyword. Save-and-close commits pending grid edits through EndEditDataGrid, saves,
' then closes. Closing with unsaved changes asks first.
Imports System.Windows

Namespace ViewModel.Einstellungen
Public Class KategorienViewModel
    Inherits ViewModelBase

    Sub New(Keywords As KeywordConfigViewModel)
        _Keywords = Keywords
    End Sub

    Delegate Sub EndEditDataGridDelegate()
    Public Property EndEditDataGrid As EndEditDataGridDelegate

    Private Sub DeleteDelegate()
        Keywords.DeleteSelectedKeyword()
    End Sub
    Private Sub KategorienViewModel_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' When Keywords or its KeywordCollection is Nothing, the condition evaluates to Nothing,
        ' which counts as False, so no prompt appears.
        If Keywords?.KeywordCollection?.HasChanges Then
            e.Cancel = System.Windows.MessageBox.Show("Wollen Sie wirklich ohne Speichern beenden?", "maxx",
                                       MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes
        End If
    End Sub

    Public Property SaveCloseCommand As New Command(AddressOf SaveCloseDelegate)
    Public Property DeleteCommand As New Command(AddressOf DeleteDelegate)
    Public Property CloseCommand As New Command(Sub() Me.Close(True))

    Public ReadOnly Property Keywords As KeywordConfigViewModel = Nothing
    Private Async Sub SaveCloseDelegate()
        Try
            ' Must be assigned before saving so uncommitted cell edits are ended first; if it is
            ' Nothing, Invoke throws and the error is shown.
            EndEditDataGrid.Invoke()
            Await Keywords.SaveAsync
            Me.Close(False)
        Catch ex As Exception
            UIFunction.ShowException(ex)
        End Try
    End Sub

End Class
End Namespace
