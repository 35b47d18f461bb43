''' <summary>
''' Data object that also exposes a read-only integer PositionNumber.
''' </summary>
Public Interface IPositionDataObjectBase
    Inherits IDataObjectBase

    ReadOnly Property PositionNumber As Integer

End Interface
