' Moves keyboard focus to the input box once a data context arrives, deferred to context-idle
' priority so the control is ready.
Namespace POS.Touch
Public Class BonStornoNotizView
    Private Sub EingabebereichView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.NewValue Is Nothing Then Exit Sub
        Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ContextIdle, Sub() txtEingabe.Focus())
    End Sub

End Class
End Namespace
