''' <summary>
''' Adds no members to IActionData, so implementers need only IActionData's own members.
''' </summary>
Public Interface IDiagnosticsActionData
    Inherits IActionData
End Interface
