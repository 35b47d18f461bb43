' Empties the category combo box when its delete button is pressed, and moves focus to the
' container control on every data context change.
Imports System.Windows
Imports System.Windows.Threading

Namespace View.Document
Public Class PropertiesView

    Private Sub comKategorien_DeleteButtonPressed(sender As Object, e As EventArgs)
        comKategorien.SelectedItem = Nothing
    End Sub

    Private Sub PropertiesView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' There is no null check, so this runs even when the new context is Nothing.
        Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                   Me.comContainer.Focus()
                                                               End Sub)
    End Sub
End Class
End Namespace
