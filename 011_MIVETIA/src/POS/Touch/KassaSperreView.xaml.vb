' Keeps keyboard input on the lock screen: it focuses the password box when a view model arrives
' and sends every key press on the view to it.
Imports System.Windows.Threading

Namespace POS.Touch
Public Class KassaSperreView


    Private Sub KassaSperreView_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles MyClass.DataContextChanged


        ' Focus is set right away here, without waiting for the dispatcher.
        PWDBox.Focus()

    End Sub

    Protected Sub KassaSperreView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyClass.KeyDown

        CType(Me.DataContext, KassaSperreViewModel).KeyDown_Delegate(sender, e)
    End Sub
End Class
End Namespace
