' Keeps the selected entry of the navigation list scrolled into view. Each non-null data context
' is stored as a NavigationsBereichViewModel.
Imports System.Windows
Imports System.Windows.Controls

Namespace POS.Touch
Public Class NavigationsbereichView
    Dim _objVM As NavigationsBereichViewModel = Nothing
    Private Sub Navigationsleiste_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles Navigationsleiste.SelectionChanged
        Navigationsleiste.ScrollIntoView(Navigationsleiste.SelectedItem)
    End Sub

    Private Sub NavigationsbereichView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) _
        Handles Me.DataContextChanged
        ' When the context is cleared, the field keeps the previous view model.
        If e.NewValue IsNot Nothing Then
            ' The implicit conversion throws if the new context is not a
            ' NavigationsBereichViewModel.
            _objVM = DataContext
        End If
    End Sub
End Class
End Namespace
