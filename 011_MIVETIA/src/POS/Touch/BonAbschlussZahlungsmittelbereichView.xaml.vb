' Keeps the selected position-list item in view when the client's Abschluss flag turns true, by
' listening to client property changes.
Imports System.ComponentModel

Namespace POS.Touch
Public Class BonAbschlussZahlungsmittelbereichView
    Dim _objDataContext As BonAbschlussZahlungsmittelBereichViewModel = Nothing

    Private Sub BonAbschlussZahlungsmittelbereichView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.NewValue Is Nothing Then Exit Sub
        ' Unsubscribing from the previous client first avoids duplicate or stale handlers after a
        ' context switch.
        If _objDataContext IsNot Nothing Then RemoveHandler _objDataContext.Client.PropertyChanged, AddressOf POSClientPropertyChanged
        _objDataContext = e.NewValue
        AddHandler _objDataContext.Client.PropertyChanged, AddressOf POSClientPropertyChanged
    End Sub

    'Scrollt die ListBox bei einem Abschlussbereich hoch
    Private Sub POSClientPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Any other property name, or Abschluss becoming false, exits early.
        If e.PropertyName.Equals("Abschluss") = False OrElse _objDataContext.Client.Abschluss = False Then Exit Sub
        PositionsAnzeige.ScrollIntoView(PositionsAnzeige.SelectedItem)
    End Sub

End Class
End Namespace
