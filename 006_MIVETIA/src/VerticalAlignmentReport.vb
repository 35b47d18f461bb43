''' <summary>
''' Four report vertical alignment choices, with Auto first at value 0.
''' </summary>
Public Enum VerticalAlignmentReport
    Auto
    Top
    Center
    Bottom
End Enum
