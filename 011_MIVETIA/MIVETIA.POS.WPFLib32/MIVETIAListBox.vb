''' <summary>
''' The till's list box: a ListBox that keeps its selected item in view.
''' </summary>
Public Class MIVETIAListBox
    Inherits ListBox

    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        MyBase.OnSelectionChanged(e)
        If SelectedItem IsNot Nothing Then ScrollIntoView(SelectedItem)
    End Sub

End Class
