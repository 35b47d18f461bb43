''' <summary>
''' Marks a data object as primitive (0) or constructed (1).
''' </summary>
Public Enum DataObjectType
    Primitive = &H0
    Constructed = &H1
End Enum
