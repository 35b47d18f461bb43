' Space flips the Selektiert flag of the item's DataContext. The DataContext must implement
' IMehrfachZuordnung, because the cast is not checked.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MIVETIA.MehrfachZuordnung
Public Class MaxxDropDownListBoxItem
    Inherits ListBoxItem

    Private Sub ListBoxMehrfachZuordnung_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Space Then
            Dim objMehrfachZuordnung As IMehrfachZuordnung = CType(DataContext, IMehrfachZuordnung)

            If objMehrfachZuordnung.Selektiert = False Then
                objMehrfachZuordnung.Selektiert = True
            Else
                objMehrfachZuordnung.Selektiert = False
            End If

        End If
    End Sub

End Class
