''' <summary>
''' Looks up an ITimestamp either for an updateable object or by Guid.
''' </summary>
Public Interface ITimestamps
    Function GetTimestamp(UpdateableObject As IUpdateableObject) As ITimestamp
    Function GetTimestamp(ObjectGuid As Guid) As ITimestamp
End Interface
