''' <summary>
''' Horizontal alignment choices for reports: Auto, Left, Center and Right.
''' </summary>
Public Enum HorizontalAlignmentReport
    Auto
    Left
    Center
    Right
End Enum
