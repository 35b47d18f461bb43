' Code-behind for the main touch view. When a view model arrives as DataContext, the view caches
' it and publishes itself through ParentWindow.MainWindow. The Escape and text-input handlers then
' call into that cached view model, so they rely on DataContext having been set first.
Imports System.Windows
Imports System.Windows.Input
Namespace POS.Touch
Public Class MainView

    Private _objVM As MainViewModel = Nothing

    Private Sub MainView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        If e.NewValue Is Nothing = False Then

            Me._objVM = DirectCast(e.NewValue, MainViewModel)

            ParentWindow.MainWindow = Me

        End If

    End Sub

    Private Sub EingabebereichPlaceholderSetHeight() Handles EingabebereichPlaceholder.SizeChanged

        ' Both keyboard placeholders stay 3 units taller than the input area. For example, a
        ' height of 200 gives a MinHeight of 203.
        Me.VirtualKeyboardPlaceholder.MinHeight = EingabebereichPlaceholder.ActualHeight + 3
        Me.VirtualKeyboardPlaceholderSuche.MinHeight = EingabebereichPlaceholder.ActualHeight + 3

    End Sub

    Private Sub MainView_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyUp

        If e.Key = Key.Escape Then

            Me._objVM.KeyUp_Escape()

        End If

    End Sub

    Private Sub MainView_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles MyBase.PreviewTextInput

        ' Focus moves to the input text only when all five overlay or mode flags are False. If the
        ' keyboard, the park window, the re-park window, the portrait tablet mode or the admin
        ' prompt is active, typing is left where it is.
        If Me._objVM.Client.KeyboardAnzeigen = False AndAlso
           Me._objVM.Parkbereich.Client.ParkFunktion.FensterAnzeigen = False AndAlso
           Me._objVM.Parkbereich.Client.ParkFunktion.UmparkenAnzeigen = False AndAlso
           Me._objVM.Client.EinstellungenKassa.TabletModusHochformat = False AndAlso
           Me._objVM.Client.AdminViewSteuerung.AdminEingabeaufforderungVisible = False Then

            Me._objVM.Client.RaiseEventSetFocusEingabeText()

        End If

    End Sub

End Class
End Namespace
