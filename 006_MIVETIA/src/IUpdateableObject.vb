''' <summary>
''' Exposes ObjectGuid, CurrentVersion and Timestamp, and asks ITimestamps whether an update is
''' required.
''' </summary>
Public Interface IUpdateableObject
    Inherits IObjectBase, ITimestampGuid

    ReadOnly Property ObjectGuid As Guid
    ReadOnly Property CurrentVersion As Integer
    ReadOnly Property Timestamp As ITimestamp
    Function UpdateRequired(Timestamps As ITimestamps) As Boolean

End Interface
