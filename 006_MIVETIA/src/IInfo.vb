''' <summary>
''' Exposes a single read-only Message string for an info entry.
''' </summary>
Public Interface IInfo
    ReadOnly Property Message As String

End Interface
