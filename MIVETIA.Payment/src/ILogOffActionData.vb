''' <summary>
''' Adds no members, so anything implementing IActionData's members satisfies it too.
''' </summary>
Public Interface ILogOffActionData
    Inherits IActionData
End Interface
