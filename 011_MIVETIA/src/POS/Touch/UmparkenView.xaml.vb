' On each resize of the table list, takes the UmparkenViewModel from the DataContext and passes
' the list's rendered width and height, as CInt whole numbers, to UmparkenTischeViewer.
Namespace POS.Touch
Public Class UmparkenView

    Private Sub VerfuegbarerProduktBereichSetzen(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Tischeliste.SizeChanged
        Dim objVM As UmparkenViewModel
        objVM = DirectCast(DataContext, UmparkenViewModel)
        objVM.Client.ParkFunktion.UmparkenTischeViewer.SetActualSize(CInt(Tischeliste.ActualWidth), CInt(Tischeliste.ActualHeight))
    End Sub
End Class
End Namespace
