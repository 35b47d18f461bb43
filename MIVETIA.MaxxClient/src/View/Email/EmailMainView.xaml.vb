' Caches the EmailViewModel taken from DataContext and forwards folder-tree selection and grid
' double-clicks to it. A double-click on a grid cell while a mail item is selected applies that
' selection and then confirms it through OKCommand.
Imports System.Windows
Imports C1.WPF
Imports C1.WPF.DataGrid

Namespace View.Email
Public Class EmailMainView
    Inherits MaxxUserControl

    Private Sub EmailMainView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' When the context becomes Nothing, the previous view model stays cached; a context of
        ' another type throws at the cast.
        If e.NewValue IsNot Nothing Then
            _vm = CType(e.NewValue, ViewModel.EmailViewModel)
        End If
    End Sub

    Private _vm As ViewModel.EmailViewModel = Nothing

    Private Sub Folders_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        _vm.Outlook.SelectedFolder = TryCast(e.NewValue, MIVETIA.MaxxClient.Email.OutlookFolder)
    End Sub

    Private Sub grdMails_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles grdMails.MouseDoubleClick
        If _vm.Outlook.SelectedEmailItem IsNot Nothing Then
            Dim p As Point
            p = e.GetPosition(Nothing)

            Dim cell As DataGridCell
            cell = grdMails.GetCellFromPoint(p)

            ' Double-clicks that land outside any cell are ignored.
            If cell IsNot Nothing Then
                ' The selection is applied before OKCommand runs, so the command executes after
                ' it.
                _vm.SelectMailAfterDoubleClick()
                _vm.OKCommand.Execute(Nothing)
            End If

        End If
    End Sub

End Class
End Namespace
