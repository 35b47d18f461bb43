''' <summary>
''' Named choices for character spacing: None, Normal, Name, Upper and Lower.
''' </summary>
Public Enum CharacterSpace
    None
    Normal
    Name
    Upper
    Lower
End Enum
