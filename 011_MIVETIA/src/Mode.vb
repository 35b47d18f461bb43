''' <summary>
''' Three modes: None, Flat and Complete, read through IModeAttr.
''' </summary>
Public Enum Mode
    None
    Flat
    Complete
End Enum
