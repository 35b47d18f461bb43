''' <summary>
''' Adds no members to IActionCompletedEventArgs; only its type sets it apart.
''' </summary>
Public Interface ILogOffCompletedEventArgs
    Inherits IActionCompletedEventArgs
End Interface
