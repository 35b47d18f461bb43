' Scrolls the position list so that whichever item becomes selected, including one selected from
' code, comes into view.
Imports System.Windows.Controls

Namespace POS.Touch
Public Class PositionslistebereichView
    Private Sub Positionsliste_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles Positionsliste.SelectionChanged
        Positionsliste.ScrollIntoView(Positionsliste.SelectedItem)
    End Sub
End Class
End Namespace
