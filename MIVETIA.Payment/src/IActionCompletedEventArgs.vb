''' <summary>
''' Describes a finished action's result: which action it was, its completion code and a status
''' text.
''' </summary>
Public Interface IActionCompletedEventArgs

    ReadOnly Property ActionCode() As ActionCode
    ReadOnly Property Status() As CompletionCode

    ReadOnly Property StatusText As String
End Interface
