' Once the view has loaded, keyboard focus moves to the close button.
Imports System.Windows
Imports System.Windows.Threading

Namespace View
Public Class BoxxSettingView

    Private Sub BoxxSettingView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Queued at ContextIdle so focus is set after pending layout and render work, not inside
        ' the Loaded handler.
        Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                   Me.cmdSchließen.Focus()
                                                               End Sub)
    End Sub
End Class
End Namespace
