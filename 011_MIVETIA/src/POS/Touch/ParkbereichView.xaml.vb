' Code-behind that forwards view events to the ParkbereichViewModel in its DataContext. On each
' DataContext change it moves its PropertyChanged subscription from the old model's
' Client.ParkFunktion to the new one. When that object reports "SelectedBons", the text box gets
' focus with its text selected. Resizing the table list passes its size to TischeViewer, and key
' releases go to KeyUp_Delegate.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace POS.Touch
Public Class ParkbereichView
    Private _objVM As ParkbereichViewModel

    Private Sub VerfuegbarerProduktBereichSetzen(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles Tischeliste.SizeChanged
        _objVM = DirectCast(DataContext, ParkbereichViewModel)
        _objVM.Client.ParkFunktion.TischeViewer.SetActualSize(CInt(Tischeliste.ActualWidth), CInt(Tischeliste.ActualHeight))
    End Sub

    Private Sub DataContextChanged_Sub(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.OldValue IsNot Nothing Then
            ' Unsubscribing stops a replaced model from still moving focus in this view.
            RemoveHandler DirectCast(e.OldValue, ParkbereichViewModel).Client.ParkFunktion.PropertyChanged, AddressOf pc
        End If
        If e.NewValue IsNot Nothing Then
            _objVM = DirectCast(DataContext, ParkbereichViewModel)
            AddHandler _objVM.Client.ParkFunktion.PropertyChanged, AddressOf pc
        End If
    End Sub

    Private Sub SetFocus()
        txtText.Focus()
        txtText.SelectAll()
    End Sub

    Private Sub ParkbereichView_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        _objVM.KeyUp_Delegate(sender, e)
    End Sub

    Private Sub pc(sender1 As Object, e1 As PropertyChangedEventArgs)
        If e1.PropertyName.Equals("SelectedBons") Then
            SetFocus()
        End If
    End Sub


End Class
End Namespace
