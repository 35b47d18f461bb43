' Moves keyboard focus to the text box whenever the view gets a new data context or its checkbox
' is checked. On a context change the caret goes after the last character, so typing adds to the
' existing text.
Imports System.Windows

Namespace POS.Touch
Public Class NavigationsButtonDefinierenView

    Private Sub NavigationsButtonDefinierenView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) _
        Handles Me.DataContextChanged

        ' ContextIdle waits until bindings have pushed the new text, so Text.Length is measured on
        ' the new context's value.
        Dispatcher.BeginInvoke(Threading.DispatcherPriority.ContextIdle,
                               Sub()
                                   Me.TextBox.SelectionStart = Me.TextBox.Text.Length
                                   Me.TextBox.SelectionLength = 0
                                   Me.TextBox.Focus()
                               End Sub)
    End Sub

    Private Sub TreeView_OnSelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))

    End Sub


    Private Sub NavigationsButtonDefinierenView_Loaded() Handles Me.Loaded
        ' Checking the box sends focus back to the text box.
        AddHandler chkFavorit.Checked , Sub() Me.TextBox.Focus()
    End Sub

End Class
End Namespace
