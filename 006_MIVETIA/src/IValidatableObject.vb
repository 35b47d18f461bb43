''' <summary>
''' Adds no members; it brings IValidation into IObjectBase.
''' </summary>
Public Interface IValidatableObject
    Inherits IValidation
End Interface
