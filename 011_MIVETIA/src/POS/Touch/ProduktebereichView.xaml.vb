' Caches the ProdukteBereichViewModel from each non-null data context. Whenever the product area
' is resized, its rounded width and height go to ProduktButtonViewer.SetActualSize on that model's
' Client.
Imports System.Windows
Imports System.Windows.Threading

Namespace POS.Touch
Public Class ProduktebereichView
    Dim _objVM As ProdukteBereichViewModel = Nothing
    Private Sub ProduktebereichView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) _
        Handles Me.DataContextChanged
        If e.NewValue IsNot Nothing Then
            _objVM = e.NewValue
        End If
    End Sub

    Private Sub VerfuegbarerProduktBereichSetzen(sender As Object, e As SizeChangedEventArgs) _
        Handles Produktbereich.SizeChanged
        ' Queues the update on the dispatcher of the thread raising SizeChanged instead of running
        ' it inside the handler.
        Dispatcher.CurrentDispatcher.BeginInvoke(Sub()
                                                     ' Skipped until a view model is set. CInt rounds
                                                     ' halves to even, so 412.5 becomes 412 and 413.5
                                                     ' becomes 414.
                                                     If _objVM IsNot Nothing Then _objVM.Client.ProduktButtonViewer.SetActualSize(CInt(Produktbereich.ActualWidth), CInt(Produktbereich.ActualHeight))
                                                 End Sub)
    End Sub
End Class
End Namespace
