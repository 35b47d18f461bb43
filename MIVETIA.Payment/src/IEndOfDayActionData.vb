''' <summary>
''' An empty extension of IActionData, so only its type distinguishes it.
''' </summary>
Public Interface IEndOfDayActionData
    Inherits IActionData
End Interface
