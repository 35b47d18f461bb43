''' <summary>
''' Describes the base for action input, exposing only which action is requested.
''' </summary>
Public Interface IActionData

    ReadOnly Property ActionCode() As ActionCode

End Interface
