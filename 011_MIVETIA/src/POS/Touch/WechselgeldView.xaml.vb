' Keeps the WechselgeldViewModel from each non-null data context, moves focus into txtEingabe once
' the dispatcher is idle, and passes every key release on the view to the view model's
' KeyUp_Delegate.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Namespace POS.Touch
Public Class WechselgeldView

    Private _objVM As WechselgeldViewModel = Nothing

    Private Sub WechselgeldView_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        If Not e.NewValue Is Nothing Then
            ' After the change, DataContext already holds e.NewValue, so this cast reads the same
            ' object.
            _objVM = DirectCast(DataContext, WechselgeldViewModel)
            Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                      txtEingabe.Focus()
                                                                  End Sub)

        End If

    End Sub

    Private Sub WechselgeldView_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        ' This needs _objVM to have been set by an earlier non-null DataContext change.
        _objVM.KeyUp_Delegate(sender, e)
    End Sub

End Class
End Namespace
