' Stand-in for ComponentOne C1.WPF.4: event argument types.

''' <summary>Old and new value of a changed property.</summary>
Public Class PropertyChangedEventArgs(Of T)
    Inherits EventArgs

    Public Sub New(oldValue As T, newValue As T)
        Me.OldValue = oldValue
        Me.NewValue = newValue
    End Sub

    Public ReadOnly Property OldValue As T
    Public ReadOnly Property NewValue As T
End Class

''' <summary>Event raised by an element on behalf of another (the source).</summary>
Public Class SourcedEventArgs
    Inherits EventArgs

    Public Sub New(source As Object)
        Me.Source = source
    End Sub

    Public ReadOnly Property Source As Object
End Class

''' <summary>A container was prepared for its data item.</summary>
Public Class ItemPreparedEventArgs
    Inherits EventArgs

    Public Sub New(element As DependencyObject, item As Object)
        Me.Element = element
        Me.Item = item
    End Sub

    Public ReadOnly Property Element As DependencyObject
    Public ReadOnly Property Item As Object
End Class
