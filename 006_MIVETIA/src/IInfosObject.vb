''' <summary>
''' Adds no members of its own; it brings IInformation into IObjectBase.
''' </summary>
Public Interface IInfosObject
    Inherits IInformation
End Interface
