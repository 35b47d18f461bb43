''' <summary>
''' One recorded change: a property path with its old and new value.
''' </summary>
Public Interface IChangedValue
    ReadOnly Property PropertyPath As String
    ReadOnly Property OldValue As Object
    ReadOnly Property NewValue As Object
End Interface
