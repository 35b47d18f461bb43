''' <summary>
''' Kinds of document list; None, the default, is zero.
''' </summary>
Public Enum DocumentListType As Integer
    None = 0
    Liste = 1
    Adressen = 2
    Produkte = 3
    MaxxBoxx = 4
End Enum
