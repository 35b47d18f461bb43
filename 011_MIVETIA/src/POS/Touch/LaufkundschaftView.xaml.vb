Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace POS.Touch
Partial Public Class LaufkundschaftView

    ''' <summary>
    ''' Moves keyboard focus to the line-count field whenever the view model's info type switches to
    ''' Leerzeilen. DataContextChanged moves the PropertyChanged subscription to the new view model
    ''' and stores it in this field, which the change handler then reads.
    ''' </summary>
    Private _objVM As LaufkundschaftViewModel

    Private Sub LaufkundschaftView_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        If Not e.OldValue Is Nothing Then
            ' Detaching from the replaced view model stops it from moving focus in this view.
            RemoveHandler DirectCast(e.OldValue, LaufkundschaftViewModel).PropertyChanged, AddressOf LaufKundschaftInfoArt_Changed
        End If
        If Not e.NewValue Is Nothing Then
            ' DirectCast throws InvalidCastException if the data context is any other type.
            _objVM = DirectCast(e.NewValue, LaufkundschaftViewModel)
            AddHandler _objVM.PropertyChanged, AddressOf LaufKundschaftInfoArt_Changed
        End If

    End Sub

    Private Sub LaufKundschaftInfoArt_Changed(ByVal sender1 As Object, ByVal e1 As System.ComponentModel.PropertyChangedEventArgs)

        ' Only the info-type switch matters here; other property changes are ignored.
        If e1.PropertyName.Equals("LaufKundschafInfoArt") Then
            ' Reads the stored view model rather than the sender.
            If _objVM.LaufKundschafInfoArt = LaufkundschafInfoArt.Leerzeilen Then
                txtZeilen.Focus()

                ' Focus again once layout and rendering are done, in case the field could not take
                ' focus above.
                Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                          txtZeilen.Focus()
                                                                      End Sub)
            End If
        End If

    End Sub

End Class
End Namespace
