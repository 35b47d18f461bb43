' Code-behind for a WPF view whose data-context change handler is empty.
Namespace POS.Touch
Public Class AbschlussbereichView

    Private Sub AbschlussbereichView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

    End Sub

End Class
End Namespace
