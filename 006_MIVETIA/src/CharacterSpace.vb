''' <summary>
''' Five CharacterSpace options; None comes first and so has value 0.
''' </summary>
Public Enum CharacterSpace
    None
    Normal
    Name
    Upper
    Lower
End Enum
