''' <summary>
''' Exposes one read-only flag telling whether the implementer can be validated.
''' </summary>
Public Interface IValidateableAttr

    ReadOnly Property IsValidateable As Boolean

End Interface
