''' <summary>
''' Mode enum (None, Flat, Complete) and IModeAttr, which exposes one Mode value.
''' </summary>
Public Enum Mode
    None
    Flat
    Complete
End Enum
Public Interface IModeAttr
    ReadOnly Property Mode As Mode

End Interface
