' Calls ThemeManager.GenerateTheme on this control each time its DataContext changes, including
' the first assignment.
Imports System.Windows
Imports System.Windows.Controls
Public Class MaxxUserControl
    Inherits UserControl

    Private Sub MaxxUserControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ThemeManager.GenerateTheme(Me)
    End Sub
End Class
