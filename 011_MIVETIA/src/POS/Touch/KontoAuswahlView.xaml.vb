' Takes the KontenlisteViewModel from each non-null data context, preselects the client's current
' account in Kontenliste, and saves on an item double-click.
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace POS.Touch
Public Class KontoAuswahlView

    Private _objVM As KontenlisteViewModel

    Private Sub KontoAuswahlView_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        If Not e.NewValue Is Nothing Then
            ' DirectCast throws if the new context is not a KontenlisteViewModel.
            _objVM = DirectCast(e.NewValue, KontenlisteViewModel)

            'Bestehendes Konto auswählen
            Kontenliste.SelectedItem = _objVM.Client.SelectedKonto
        End If

    End Sub

    ''' <summary>
    ''' This needs _objVM to have been set by an earlier non-null DataContext change.
    ''' </summary>
    Private Sub ItemDoubleClick(ByVal Sender As Object, e As MouseButtonEventArgs)
        _objVM.Speichern()
    End Sub


End Class
End Namespace
