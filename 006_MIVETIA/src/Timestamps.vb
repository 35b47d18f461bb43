' Keeps a list of timestamps and finds one by object Guid, returning the first match or Nothing
' when none matches.
Imports System.Runtime.Serialization
<DataContractAttribute(), KnownType(GetType(Timestamp))>
Public Class Timestamps
    Implements ITimestamps

    <DataMember()>
    Friend _objTimestamps As List(Of ITimestamp)

    ''' <summary>
    ''' The entries are copied into a new list, so later changes to the source sequence aren't seen.
    ''' A Nothing argument makes AddRange throw.
    ''' </summary>
    Sub New(Timestamps As IEnumerable(Of ITimestamp))
        Me._objTimestamps = New List(Of ITimestamp)
        Me._objTimestamps.AddRange(Timestamps)
    End Sub

    Public Function GetTimestamp(UpdateableObject As IUpdateableObject) As ITimestamp Implements ITimestamps.GetTimestamp
        Return Me._objTimestamps.Where(Function(t) t.ObjectGuid.Equals(UpdateableObject.ObjectGuid)).FirstOrDefault
    End Function

    Public Function GetTimestamp(ByVal ObjectGuid As Guid) As ITimestamp Implements ITimestamps.GetTimestamp
        Return Me._objTimestamps.Where(Function(t) t.ObjectGuid.Equals(ObjectGuid)).FirstOrDefault
    End Function
End Class
