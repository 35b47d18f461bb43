''' <summary>
''' A single informational item that exposes only its message text.
''' </summary>
Public Interface IInfo
    ReadOnly Property Message As String
End Interface
