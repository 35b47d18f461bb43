' Text typed into the cell editors of HinzufuegenDataGrid is checked against a character-class
' pattern before it is accepted.
Imports C1.WPF
Imports C1.WPF.DataGrid
Imports System.Windows.Input

Namespace View.Einstellungen
Public Class KonfigurationView

    Private Sub HinzufuegenDataGrid_BeganEdit(sender As Object, e As DataGridBeganEditEventArgs) Handles HinzufuegenDataGrid.BeganEdit
        ' A cell editor that is not a C1TextBoxBase makes the cast throw, and another handler is
        ' attached each time an edit begins.
        AddHandler CType(e.EditingElement, C1TextBoxBase).PreviewTextInput, New TextCompositionEventHandler(AddressOf PreviewTextInputDelegate)
    End Sub

    Private Sub PreviewTextInputDelegate(sender1 As Object, e1 As TextCompositionEventArgs)
        ' Setting Handled to True stops the typed text from reaching the editor.
        e1.Handled = MaxxTextBox.GetRegexResult(e1.Text, "[""#%*:<>?\\/|]")
    End Sub
End Class
End Namespace
