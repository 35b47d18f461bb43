' Serves as a base collection whose change state is tracked by a Guid, serialized under the short
' name ts and kept in step with a lazily created Timestamp object. Both sides raise change events,
' and two private handlers copy the Guid across in either direction. UpdateRequired passes the
' comparison against a set of timestamps to the shared UpdateableObjectBase.UpdateRequired.
Imports System.Runtime.Serialization

<DataContract(), KnownType(GetType(Timestamp))> _
Public MustInherit Class UpdateableObjectCollection(Of T As IObjectBase)
    Inherits ObjectCollection(Of T)
    Implements IUpdateableObjectCollection(Of T)

    Protected Sub New()
        MyBase.New
    End Sub

    Protected Sub New(elements As IEnumerable(Of T))
        MyBase.New(elements)
    End Sub

#Region "Implements IUpdateableObjectCollection"
    ''' <summary>
    ''' Stays Nothing, and no syncing takes place, until Timestamp is first read.
    ''' </summary>
    Private _objTimestamp As ITimestamp = Nothing
    Public Overloads ReadOnly Property Timestamp() As ITimestamp Implements IUpdateableObjectCollection(Of T).Timestamp
        Get
            ' The null check ensures that both handlers are attached only once per instance.
            If _objTimestamp Is Nothing Then
                _objTimestamp = New Timestamp(Me)
                AddHandler TimestampGuidChanged, AddressOf timestampGuidChangeHandler
                AddHandler _objTimestamp.TimestampChanged, AddressOf timestampChangeHandler
            End If

            Return _objTimestamp
        End Get
    End Property

    Private Sub timestampGuidChangeHandler(sender As Object, e As EventArgs)
        ' Copying only when the values differ stops the two change events from triggering each
        ' other endlessly.
        If Not _objTimestamp.TimestampGuid.Equals(Me.TimestampGuid) Then
            _objTimestamp.TimestampGuid = Me.TimestampGuid
        End If
    End Sub

    Private Sub timestampChangeHandler(sender As Object, e As EventArgs)
        ' Same guard as in the other handler; without it, each change would bounce back between
        ' the collection and its Timestamp.
        If Not _objTimestamp.TimestampGuid.Equals(Me.TimestampGuid) Then
            Me.TimestampGuid = _objTimestamp.TimestampGuid
        End If
    End Sub

    Private _objTimestampGuid As Guid = Guid.Empty
    <DataMember(Name:="ts")> _
    Public Overloads Property TimestampGuid As System.Guid Implements IUpdateableObjectCollection(Of T).TimestampGuid
        Get
            Return _objTimestampGuid
        End Get
        Set(value As Guid)
            ' Equal values return early, so neither the event nor the property notification fires.
            If Not _objTimestampGuid.Equals(value) Then
                _objTimestampGuid = value
                RaiseEvent TimestampGuidChanged(Me, New System.EventArgs)
                OnPropertyChanged("TimestampGuid")
            End If
        End Set
    End Property

    Public Event TimestampGuidChanged As EventHandler(Of EventArgs) Implements IUpdateableObjectCollection(Of T).TimestampGuidChanged

    Public Overridable Function UpdateRequired(Timestamps As ITimestamps) As Boolean Implements IUpdateableObjectCollection(Of T).UpdateRequired
        Return UpdateableObjectBase.UpdateRequired(Me, Timestamps)
    End Function
#End Region

End Class
