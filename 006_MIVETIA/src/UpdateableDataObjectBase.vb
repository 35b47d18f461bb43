' Base for data objects that carry an ITimestamp and keep its Guid equal to the object's
' TimestampGuid. Two event handlers make this link, attached both at construction and after
' data-contract deserialization. UpdateRequired defers to the shared check in
' UpdateableObjectBase.
Imports System.Runtime.Serialization

<DataContract>
<KnownType(GetType(Timestamp))>
Public MustInherit Class UpdateableDataObjectBase
    Inherits DataObjectBase
    Implements IUpdateableDataObject

    ''' <summary>
    ''' Created by the field initializer before the constructor body runs, so the handlers attached
    ''' in New have a target. It is also serialized as a data member.
    ''' </summary>
    <DataMember>
    Friend _objTimestamp As ITimestamp = New Timestamp(Me)

    Protected Sub New()
        AddHandlerTimestampGuidChanged()
    End Sub

    Public MustOverride ReadOnly Property ObjectGuid As Guid Implements IUpdateableObject.ObjectGuid
    Public MustOverride ReadOnly Property CurrentVersion As Integer Implements IUpdateableObject.CurrentVersion

    Public ReadOnly Property Timestamp As ITimestamp Implements IUpdateableObject.Timestamp
        Get
            Return _objTimestamp
        End Get
    End Property

    Public Overridable Function UpdateRequired(Timestamps As ITimestamps) As Boolean Implements IUpdateableObject.UpdateRequired
        Return UpdateableObjectBase.UpdateRequired(Me, Timestamps)
    End Function

    Private Sub AddHandlerTimestampGuidChanged()
        AddHandler _objTimestamp.TimestampChanged, Sub()
                                                       If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
                                                           TimestampGuid = _objTimestamp.TimestampGuid
                                                       End If
                                                   End Sub

        AddHandler TimestampGuidChanged, Sub()
                                             If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
                                                 _objTimestamp.TimestampGuid = TimestampGuid
                                             End If
                                         End Sub
    End Sub
    ''' <summary>
    ''' DataContract deserialization skips constructors and field initializers, so the handlers must
    ''' be attached again here.
    ''' </summary>
    <OnDeserialized()>
    Friend Sub OnDeserialized(context As StreamingContext)
        AddHandlerTimestampGuidChanged()
    End Sub
End Class
