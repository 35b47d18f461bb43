Imports System.Windows

Namespace POS.Touch
Public Class OptionenView
    Private _objVM As OptionenViewModel = Nothing

    Private Sub OptionenView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.NewValue IsNot Nothing Then
            _objVM = DirectCast(e.NewValue, OptionenViewModel)
        End If
    End Sub

    Private Sub Optionsbereich_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Optionsbereich.SizeChanged
        ' Queued on the dispatcher so the width changes after this layout pass. Each resize sets
        ' the width to the options area's new width plus 45, e.g. 300 becomes 345.
        Dispatcher.CurrentDispatcher.BeginInvoke(Sub() Canvas1.Width = e.NewSize.Width + 45)
    End Sub

End Class
End Namespace
