' Lets a custom-templated window be dragged by its title element: once loaded, it looks up the
' template part PART_Title and calls DragMove on a left-button press there.
Imports System.Windows
Imports System.Windows.Input

Public Class MaxxWindow
    Inherits Window

    Private WithEvents _objTitle As FrameworkElement = Nothing

    Private Sub MIVETIADialogWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me._objTitle = TryCast(Me.GetTemplateChild("PART_Title"), FrameworkElement)
    End Sub

    Private Sub _objTitle_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles _objTitle.MouseLeftButtonDown
        Me.DragMove()
    End Sub
End Class
