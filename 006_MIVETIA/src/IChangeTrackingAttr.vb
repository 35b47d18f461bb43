''' <summary>
''' Attribute that tells change tracking how far to follow a property (Mode.None leaves it out).
''' </summary>
Public Interface IChangeTrackingAttr
    Inherits IModeAttr
End Interface
