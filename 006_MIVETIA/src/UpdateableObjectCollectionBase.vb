' Updateable base for ObjectCollectionBase, using the same lazy scheme as
' UpdateableObjectCollection with the field typed as ITimestamp. The Timestamp getter creates the
' timestamp on demand and links it to TimestampGuid through a handler pair added once.
' UpdateRequired calls the shared check in UpdateableObjectBase.
Imports System.Runtime.Serialization

<DataContract>
<KnownType(GetType(Timestamp))>
Public MustInherit Class UpdateableObjectCollectionBase(Of T As IObjectBase)
    Inherits ObjectCollectionBase(Of T)
    Implements IUpdateableObjectCollectionBase(Of T)

    ''' <summary>
    ''' Nothing until the Timestamp getter creates it or deserialization restores it.
    ''' </summary>
    <DataMember>
    Friend _objTimestamp As ITimestamp = Nothing
    Private _objTimestampGuid As Guid = Guid.Empty
    ''' <summary>
    ''' DataContract deserialization does not run the = False initializer, but the field's default
    ''' is also False, so a deserialized instance still links on its first Timestamp read.
    ''' </summary>
    Private _blnTimestampHandlersAttached As Boolean = False

    Public MustOverride ReadOnly Property ObjectGuid As Guid Implements IUpdateableObject.ObjectGuid
    Public MustOverride ReadOnly Property CurrentVersion As Integer Implements IUpdateableObject.CurrentVersion

    Public ReadOnly Property Timestamp As ITimestamp Implements IUpdateableObject.Timestamp
        Get
            ' The sync handlers are attached only here. TimestampGuid and the Timestamp are linked
            ' once Timestamp has first been read on this instance.
            If _objTimestamp Is Nothing Then
                _objTimestamp = New Timestamp(Me)
            End If
            ' Guards against adding the handler pair again on later reads.
            If Not _blnTimestampHandlersAttached Then
                _blnTimestampHandlersAttached = True
                ' Copies the collection's Guid into the Timestamp; the inequality check skips the
                ' copy when both already match.
                AddHandler TimestampGuidChanged, Sub()
                                                     If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
                                                         _objTimestamp.TimestampGuid = TimestampGuid
                                                     End If
                                                 End Sub
                ' Copies the Timestamp's Guid into the collection. Setting TimestampGuid raises
                ' TimestampGuidChanged, whose handler then finds both equal.
                AddHandler _objTimestamp.TimestampChanged, Sub()
                                                               If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
                                                                   TimestampGuid = _objTimestamp.TimestampGuid
                                                               End If
                                                           End Sub
            End If
            Return _objTimestamp
        End Get
    End Property

    Protected Sub New()

    End Sub

    <DataMember(Name:="ts")>
    Public Property TimestampGuid As Guid Implements ITimestampGuid.TimestampGuid
        Get
            Return _objTimestampGuid
        End Get
        Set(value As Guid)
            ' Setting the same value raises nothing, which ends the exchange between the two
            ' handlers.
            If Not _objTimestampGuid.Equals(value) Then
                _objTimestampGuid = value
                RaiseEvent TimestampGuidChanged(Me, New EventArgs)
                OnPropertyChanged("TimestampGuid")
            End If
        End Set
    End Property

    Public Event TimestampGuidChanged(sender As Object, e As EventArgs) Implements ITimestampGuid.TimestampGuidChanged

    Public Overridable Function UpdateRequired(Timestamps As ITimestamps) As Boolean Implements IUpdateableObject.UpdateRequired
        Return UpdateableObjectBase.UpdateRequired(Me, Timestamps)
    End Function


End Class
