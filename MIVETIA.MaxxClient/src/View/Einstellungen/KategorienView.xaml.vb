' Connects the view to its KategorienViewModel: a new data context receives a callback that ends
' the grid's current row edit, then the first row is selected and focused once the dispatcher is
' idle.
Imports System.Windows
Imports System.Windows.Threading
Imports MIVETIA.MaxxClient.ViewModel.Einstellungen

Namespace View.Einstellungen
Public Class KategorienView
    Private _objVM As KategorienViewModel = Nothing

    Private Sub KategorienView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.NewValue IsNot Nothing Then
            _objVM = CType(e.NewValue, KategorienViewModel)
            ' The view model can now end grid edits without a reference to the grid; a previous
            ' model keeps its own callback.
            _objVM.EndEditDataGrid = AddressOf EndEditDataGrid

            Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                       Me.Grid.SelectedIndex = 0

                                                                       Me.Grid.Focus()
                                                                   End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Reached through the view model's EndEditDataGrid delegate.
    ''' </summary>
    Private Sub EndEditDataGrid()
        Me.Grid.EndEditRow(True)
    End Sub
End Class
End Namespace
