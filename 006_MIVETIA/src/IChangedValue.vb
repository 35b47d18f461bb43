''' <summary>
''' One changed value: a property path together with its old and new values.
''' </summary>
Public Interface IChangedValue
    ReadOnly Property PropertyPath As String
    ReadOnly Property OldValue As Object
    ReadOnly Property NewValue As Object

End Interface
