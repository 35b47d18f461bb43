''' <summary>
''' Object with an ObjectGuid, CurrentVersion and Timestamp. UpdateRequired answers from a supplied
''' ITimestamps.
''' </summary>
Public Interface IUpdateableObject
    Inherits IObjectBase, ITimestampGuid

    ReadOnly Property ObjectGuid As System.Guid

    ReadOnly Property CurrentVersion As Integer

    ReadOnly Property Timestamp As ITimestamp

    Function UpdateRequired(Timestamps As ITimestamps) As Boolean
End Interface
