' Mouse-up handlers on data grid rows change how much of a parked position is taken over. Clicking
' an existing item raises the take-over quantity, and clicking a taken-over item lowers it.
Imports System.Windows.Controls
Imports System.Windows.Input
Namespace POS.Touch
Public Class WiederaufnahmeView

    Private Sub ItemVorhanden_MouseUp(ByVal Sender As Object, ByVal e As MouseButtonEventArgs)
        MengeErhoehen(Sender)
    End Sub
    Private Sub ItemUebernahme_MouseUp(ByVal Sender As Object, ByVal e As MouseButtonEventArgs)
        MengeVerringern(Sender)
    End Sub

    Private Sub MengeErhoehen(ByVal Sender As Object)
        ' The sender must be a DataGridRow whose item implements IGeparktePosition, or CType
        ' throws.
        Dim objElement As IGeparktePosition = CType(CType(Sender, DataGridRow).DataContext, IGeparktePosition)
        objElement.MengeUebernahmeErhoehen()
    End Sub
    Private Sub MengeVerringern(ByVal Sender As Object)
        Dim objElement As IGeparktePosition = CType(CType(Sender, DataGridRow).DataContext, IGeparktePosition)
        objElement.MengeUebernahmeVerringern()
    End Sub
End Class
End Namespace
