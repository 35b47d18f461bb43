''' <summary>
''' Adds no members; it makes a business-object collection updateable.
''' </summary>
Public Interface IUpdateableObjectCollection(Of T As IObjectBase)
    Inherits IObjectCollection(Of T), IUpdateableObject
End Interface
