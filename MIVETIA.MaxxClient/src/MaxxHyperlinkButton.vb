' A Button that leaves the tab order once its template is applied. It marks double clicks as
' handled so they stop bubbling to its parents.
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class MaxxHyperlinkButton
    Inherits Button

    Public Overrides Sub OnApplyTemplate()
        IsTabStop = False
        MyBase.OnApplyTemplate()
    End Sub

    Private Sub HyperlinkButton_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDoubleClick
        e.Handled = True
    End Sub


End Class
