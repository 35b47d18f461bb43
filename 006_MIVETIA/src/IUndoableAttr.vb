''' <summary>
''' Mode attribute that also carries an integer OrderNumber.
''' </summary>
Public Interface IUndoableAttr
    Inherits IModeAttr

    ReadOnly Property OrderNumber As Integer

End Interface
