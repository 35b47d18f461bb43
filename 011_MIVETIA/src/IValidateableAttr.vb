''' <summary>
''' Exposes, as a Boolean, whether the implementer is validateable.
''' </summary>
Public Interface IValidateableAttr

    ReadOnly Property IsValidateable As Boolean

End Interface
