' Lets rows of a data grid change a per-position transfer quantity: mouse-up on an available-item
' row raises it, and mouse-up on a transfer row lowers it.
Namespace POS.Touch
Public Class TABLETAbrechnenView

    Private _objVM As TABLETAbrechnenViewModel

    Private Sub TABLETAbrechnenView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        If e.NewValue IsNot Nothing Then
            ' A non-null data context of any other type throws here.
            _objVM = DirectCast(e.NewValue, TABLETAbrechnenViewModel)
        End If

    End Sub

    Private Sub ItemVorhanden_MouseUp(Sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        MengeErhoehen(Sender)

    End Sub

    Private Sub ItemUebernahme_MouseUp(Sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        MengeVerringern(Sender)

    End Sub

    ''' <summary>
    ''' The sender must be a DataGridRow whose DataContext implements IGeparktePosition; the item
    ''' itself performs the quantity change.
    ''' </summary>
    Private Sub MengeErhoehen(Sender As Object)
        Dim objMyItem = DirectCast(DirectCast(Sender, System.Windows.Controls.DataGridRow).DataContext, IGeparktePosition)
        objMyItem.MengeUebernahmeErhoehen()
    End Sub

    Private Sub MengeVerringern(Sender As Object)
        Dim objMyItem = DirectCast(DirectCast(Sender, System.Windows.Controls.DataGridRow).DataContext, IGeparktePosition)
        objMyItem.MengeUebernahmeVerringern()
    End Sub

End Class
End Namespace
