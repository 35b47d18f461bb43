''' <summary>
''' Object collection base that also carries the IUpdateableObject timestamp and version members.
''' </summary>
Public Interface IUpdateableObjectCollectionBase(Of T As IObjectBase)
    Inherits IObjectCollectionBase(Of T), IUpdateableObject
End Interface
