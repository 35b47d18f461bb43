' When a non-null data context arrives, it is kept as the query view model and focus moves to the
' filter control once the dispatcher is idle.
Imports System.Windows
Imports System.Windows.Threading
Imports MIVETIA.MaxxClient.ViewModel.Document

Namespace View.Document
Public Class QueryView
    Private _vm As QueryViewModel = Nothing

    Private Sub QueryView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' A Nothing context skips both the cast and the focus change, leaving _vm at its previous
        ' value.
        If e.NewValue IsNot Nothing Then
            ' CType throws InvalidCastException if the context is not a QueryViewModel.
            Me._vm = CType(e.NewValue, QueryViewModel)

            Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                       Me.FilterUserControl.Focus()
                                                                   End Sub)
        End If
    End Sub
End Class
End Namespace
