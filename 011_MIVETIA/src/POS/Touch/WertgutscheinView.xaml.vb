' Checks text typed into txtAnzahl and txtEinzelwert through the view model's client, and requests
' focus in txtEinzelwert on both Loaded and DataContextChanged. Each handler reads the view model
' from DataContext when input arrives, so no reference is cached.
Imports System.Windows.Input
Imports System.Windows.Threading

Namespace POS.Touch
Public Class WertgutscheinView

    Private Sub txtAnzahl_PreviewKeyDown(ByVal sender As System.Object, ByVal e As TextCompositionEventArgs) Handles txtAnzahl.PreviewTextInput
        Dim objVM As WertgutscheinViewModel

        objVM = DirectCast(DataContext, WertgutscheinViewModel)

        ' When the client returns True, Handled stops WPF from inserting the typed character.
        e.Handled = objVM.Client.HandleKeyInteger(e.Text)

    End Sub

    Private Sub txtEinzelwert_PreviewKeyDown(ByVal sender As System.Object, ByVal e As TextCompositionEventArgs) Handles txtEinzelwert.PreviewTextInput
        Dim objVM As WertgutscheinViewModel

        objVM = DirectCast(DataContext, WertgutscheinViewModel)

        ' This uses a different client check than txtAnzahl, so the two boxes accept different
        ' characters.
        e.Handled = objVM.Client.HandledKeyWithoutFunktion(e.Text)

        ' A typed "-" moves the caret to index 1 whether or not the client handled it.
        If e.Text.Equals("-") Then
            txtEinzelwert.SelectionStart = 1
        End If

    End Sub

    ''' <summary>
    ''' Focus is requested here and again on Loaded, so it lands even if the context is set before
    ''' the view is shown.
    ''' </summary>
    Private Sub WertgutscheinView_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                  txtEinzelwert.Focus()
                                                              End Sub)
    End Sub

    ''' <summary>
    ''' ContextIdle defers focus until layout is done, when txtEinzelwert can accept it.
    ''' </summary>
    Private Sub WertgutscheinView_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                  txtEinzelwert.Focus()
                                                              End Sub)
    End Sub
End Class
End Namespace
