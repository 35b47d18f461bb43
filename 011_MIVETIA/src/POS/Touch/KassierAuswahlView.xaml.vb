' Makes the cashier selection screen keyboard-driven by keeping focus in the password box and
' sending key presses on the view to a KassierWechselViewModel.
Imports System.Windows.Threading

Namespace POS.Touch
Public Class KassierAuswahlView


    Private Sub KassierAuswahlView_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles MyClass.DataContextChanged

        ' ContextIdle priority runs the focus call after layout and binding have finished, so the
        ' new content does not take focus back.
        Me.Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()


                                      PWDBox.Focus()
                                  End Sub)

    End Sub

    Protected Sub Kassierliste_MouseLeftButtonUp() Handles KassierListe.MouseLeftButtonUp
        ' Gives focus back to the password box after a list click, so typing continues there.
        PWDBox.Focus()
    End Sub
    Protected Sub KeyboardView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyClass.KeyDown

        ' The DataContext is cast to KassierWechselViewModel, so it must be of that type.
        CType(Me.DataContext, KassierWechselViewModel).KeyDown_Delegate(sender, e)
    End Sub
End Class
End Namespace
