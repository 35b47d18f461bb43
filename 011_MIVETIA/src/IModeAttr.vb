''' <summary>
''' Exposes a Mode value, which is one of None, Flat or Complete.
''' </summary>
Public Interface IModeAttr
    ReadOnly Property Mode As Mode
End Interface
