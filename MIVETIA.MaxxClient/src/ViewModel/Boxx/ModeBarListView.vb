Imports System.Windows.Controls
Imports System.Windows.Data

Namespace ViewModel.Boxx
    ''' <summary>
    ''' The mode bar of a live Boxx job in the contact info: lists the entries of its data context.
    ''' </summary>
    Public Class ModeBarListView
        Inherits ItemsControl

        Public Sub New()
            SetBinding(ItemsSourceProperty, New Binding())
        End Sub
    End Class
End Namespace
