''' <summary>
''' Lists four class codes, 0 to 3, as hexadecimal enum values.
''' </summary>
Public Enum ClassType
    UniversalClass = &H0
    ApplicationClass = &H1
    ContextSpecificClass = &H2
    PrivateClass = &H3
End Enum
