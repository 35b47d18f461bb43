' Holds a list of timestamps and looks one up by object Guid, either taken from an updateable
' object or passed in directly.
Imports System.Runtime.Serialization

<DataContract>
<KnownType(GetType(Timestamp))>
Public Class Timestamps : Implements ITimestamps
    <DataMember>
    Friend _objTimestamps As New List(Of ITimestamp)

    Public Sub New(Timestamps As IEnumerable(Of ITimestamp))
        _objTimestamps.AddRange(Timestamps)
    End Sub

    Public Function GetTimestamp(UpdateableObject As IUpdateableObject) As ITimestamp Implements ITimestamps.GetTimestamp
        ' The lookup is a linear scan that returns the first match in insertion order, or Nothing
        ' when no timestamp has that Guid.
        Return _objTimestamps.Where(Function(t) t.ObjectGuid.Equals(UpdateableObject.ObjectGuid)).FirstOrDefault
    End Function

    Public Function GetTimestamp(ObjectGuid As Guid) As ITimestamp Implements ITimestamps.GetTimestamp
        Return _objTimestamps.Where(Function(t) t.ObjectGuid.Equals(ObjectGuid)).FirstOrDefault
    End Function
End Class
