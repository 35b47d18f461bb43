''' <summary>
''' Four report alignment choices, with Auto first at value 0.
''' </summary>
Public Enum HorizontalAlignmentReport
    Auto
    Left
    Center
    Right
End Enum
