' Updateable base for ObjectCollection lists. The ITimestamp is created lazily and linked to the
' collection's own TimestampGuid only when Timestamp is read. UpdateRequired reuses the shared
' check in UpdateableObjectBase, which itself reads TimestampGuid and CurrentVersion rather than
' Timestamp.
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization

<DataContract>
<KnownType(GetType(Timestamp))>
Public MustInherit Class UpdateableObjectCollection(Of T As IObjectBase)
    Inherits ObjectCollection(Of T)
    Implements IUpdateableObjectCollection(Of T)

    ''' <summary>
    ''' Starts as Nothing and is set either by the Timestamp getter or by deserialization.
    ''' </summary>
    <DataMember>
    Friend _objTimestamp As Timestamp = Nothing

    Public MustOverride ReadOnly Property ObjectGuid As Guid Implements IUpdateableObject.ObjectGuid
    Public MustOverride ReadOnly Property CurrentVersion As Integer Implements IUpdateableObject.CurrentVersion

    Protected Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(elements As IEnumerable(Of T))
        MyBase.New(elements)
    End Sub

    Private _objTimestampGuid As Guid = Guid.Empty
    ''' <summary>
    ''' Not a data member, and left False by deserialization, so after deserializing, the next read
    ''' of Timestamp attaches the handlers to the restored instance.
    ''' </summary>
    Private _blnTimestampHandlersAttached As Boolean
    Public ReadOnly Property Timestamp As ITimestamp Implements IUpdateableObject.Timestamp
        Get
            ' The sync handlers exist only after the first read of Timestamp.
            If _objTimestamp Is Nothing Then
                _objTimestamp = New Timestamp(Me)
            End If
            ' The flag ensures the two handlers are added only once, even though the getter runs
            ' on every read.
            If Not _blnTimestampHandlersAttached Then
                _blnTimestampHandlersAttached = True
                AddHandler TimestampGuidChanged, Sub()
                                                     If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
                                                         _objTimestamp.TimestampGuid = TimestampGuid
                                                     End If
                                                 End Sub
                AddHandler _objTimestamp.TimestampChanged, Sub()
                                                               If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
                                                                   TimestampGuid = _objTimestamp.TimestampGuid
                                                               End If
                                                           End Sub
            End If
            Return _objTimestamp
        End Get
    End Property

    <DataMember(Name:="ts")>
    Public Property TimestampGuid As Guid Implements ITimestampGuid.TimestampGuid
        Get
            Return _objTimestampGuid
        End Get
        Set(value As Guid)
            ' Events fire only on a real change, so a copy made by a link handler does not echo
            ' back.
            If Not _objTimestampGuid.Equals(value) Then
                _objTimestampGuid = value
                RaiseEvent TimestampGuidChanged(Me, New EventArgs)
                OnPropertyChanged("TimestampGuid")
            End If
        End Set
    End Property
    Public Event TimestampGuidChanged(sender As Object, e As EventArgs) Implements ITimestampGuid.TimestampGuidChanged

    ''' <summary>
    ''' Uses the same decision table as UpdateableObjectBase.UpdateRequired; for example, a matching
    ''' Guid with versions 3 and 4 gives True.
    ''' </summary>
    Public Overridable Function UpdateRequired(Timestamps As ITimestamps) As Boolean Implements IUpdateableObject.UpdateRequired
        Return UpdateableObjectBase.UpdateRequired(Me, Timestamps)
    End Function


End Class
