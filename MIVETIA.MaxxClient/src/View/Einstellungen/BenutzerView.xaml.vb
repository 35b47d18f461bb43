' On each data context change, the first grid row is selected and the grid gets focus, deferred
' until the dispatcher reaches ContextIdle.
Imports System.Windows
Imports System.Windows.Threading

Namespace View.Einstellungen
Public Class BenutzerView
    Private Sub BenutzerView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                   ' Running after pending binding and layout work lets
                                                                   ' the new items reach the grid before row 0 is
                                                                   ' selected.
                                                                   Me.Grid.SelectedIndex = 0

                                                                   Me.Grid.Focus()
                                                               End Sub)
    End Sub
End Class
End Namespace
