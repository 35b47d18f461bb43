Namespace POS.Touch
    ''' <summary>
    ''' The on-screen keyboard: the view model lays its keys into KeyboardContainer.
    ''' </summary>
    Public Class KeyboardView

        Private Sub KeyboardView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            Dim objVM = TryCast(e.NewValue, IKeyboardViewModel)
            If objVM IsNot Nothing Then objVM.GenerateVirtualKeyboard(Me.KeyboardContainer)
        End Sub

    End Class
End Namespace
