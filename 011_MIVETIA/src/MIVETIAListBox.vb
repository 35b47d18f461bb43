''' <summary>
''' On preview touch-down, the list box captures the touch device so that later events for that
''' touch come to it.
''' </summary>
Public Class MIVETIAListBox
    Inherits System.Windows.Controls.ListBox

    Private Sub ME_TouchDown(sender As Object, e As System.Windows.Input.TouchEventArgs) Handles Me.PreviewTouchDown
        DirectCast(sender, System.Windows.Controls.ListBox).CaptureTouch(e.TouchDevice)
    End Sub
End Class
