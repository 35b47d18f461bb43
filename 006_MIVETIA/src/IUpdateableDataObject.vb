''' <summary>
''' Adds no members; it joins the data object and update contracts.
''' </summary>
Public Interface IUpdateableDataObject
    Inherits IDataObjectBase, IUpdateableObject
End Interface
