Imports System.Collections.Specialized
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>
''' Objekte, die diesen Knoten referenzieren, koordinieren ihr ChangeTracking - Verhalten.
''' Der Knoten selbst referenziert das eigentliche Objekt, welches das ChangeTracking unterstützt.
''' </summary>
Public Class ChangeTrackingNode
    Implements IChangeTrackingNode

#Region "Lokale Interne Objekte"
    Private Enum TrackingStatus
        Stopped
        Starting
        Started
        Stopping
        Applying
    End Enum

    Public Enum InvokeTrackingSender
        BeginTracking
        ApplyChanges
        Cancel
        EndTracking
    End Enum

    Private _objToManage As IChangeTracking
    Private _objExtraListNotify As INotifyCollectionChanged = Nothing
    Private _objExtraListItems As IEnumerable = Nothing
    Private _objAdditionalListItems As New List(Of IChangeTracking)

    Private _objPublInstPropsOfICT As List(Of Reflection.PropertyInfo) = Nothing

    Private _objTrackingLock As New Object
    Private _enuTrackingStatus As TrackingStatus = TrackingStatus.Stopped

    Private _objJobGuid As Guid

    Private _objTrackedObjects As New List(Of IChangeTracking)

#End Region

#Region "Ereignisse"
    ''' <summary>
    ''' Mitteilung darüber, daß es irgendein Change - Event gegeben hat.
    ''' </summary>
    Public Event InvokeChange As System.EventHandler(Of InvokeChangeEventArgs) Implements IChangeTrackingNode.InvokeChange

    Public Event InvokeClear As System.EventHandler(Of EventArgs) Implements IChangeTrackingNode.InvokeClear

#End Region

#Region "Konstruktor"
    Public Sub New(toManage As IChangeTracking)
        If toManage Is Nothing Then
            Throw New ArgumentNullException("toManage")
        End If

        Me._objToManage = toManage
    End Sub

    Public Sub New(toManage As IChangeTracking, extraListItems As IEnumerable, extraListNotify As INotifyCollectionChanged)
        If toManage Is Nothing Then
            Throw New ArgumentNullException("toManage")
        End If
        If extraListItems Is Nothing Then
            Throw New ArgumentNullException("extraListItems")
        End If
        If extraListNotify Is Nothing Then
            Throw New ArgumentNullException("extraListNotify")
        End If

        Me._objToManage = toManage
        Me._objExtraListItems = extraListItems
        Me._objExtraListNotify = extraListNotify
    End Sub

#End Region

    Private Function getIChangeTrackingObjectFromProperty(prop As Reflection.PropertyInfo) As IChangeTracking
        Return TryCast(prop.GetValue(_objToManage, Nothing), IChangeTracking)
    End Function

    ''' <summary>
    ''' Öffnet für solche Werte, die das Interface implementieren oder solche, die kaskadieren, rekursiv
    ''' das ChangeTracking
    ''' </summary>
    ''' <param name="value">Zu trakendes Objekt</param>
    Private Sub trackChild(value As IChangeTracking, JobId As Guid, Rekursiv As Boolean)
        ' Without Rekursiv only enumerable values are tracked. Plain child objects are then
        ' skipped and never added to _objTrackedObjects.
        If Rekursiv OrElse GetType(IEnumerable).IsAssignableFrom(value.GetType) Then
            AddHandler value.HasChangesChanged, AddressOf Child_HasChangesChanged
            Try
                value.ChangeTracking.BeginTracking(JobId, Rekursiv)
            Catch
                RemoveHandler value.HasChangesChanged, AddressOf Child_HasChangesChanged
                Throw
            End Try

            'Behalten der Zeiger für EndTracking
            _objTrackedObjects.Add(value)
        End If
    End Sub

    ''' <summary>
    ''' Verwendet das aufgefüllte Listen von Kindelementen für EndTracking und HasChangesChanged
    ''' </summary>
    Private Sub untrackAllChildren(JobId As Guid, InvokeClear As Boolean)
        ' The JobId is passed down so that a shared child ends only once.
        For Each iElement In _objTrackedObjects
            iElement.ChangeTracking.EndTracking(JobId, InvokeClear)
            RemoveHandler iElement.HasChangesChanged, AddressOf Child_HasChangesChanged
        Next

        ' Cleared so the next BeginTracking rebuilds the list from current property values.
        _objTrackedObjects.Clear()
    End Sub

    ''' <summary>
    ''' Verwendet das aufgefüllte Listen von Kindelementen für ApplyChanges
    ''' </summary>
    ''' <remarks>Wird allgemein vor dem Invoke des eigenen ApplyChanges ausgeführt</remarks>
    Private Sub applyAllChildren(JobId As Guid)
        For Each iElement In _objTrackedObjects
            iElement.ChangeTracking.ApplyChanges(JobId)
        Next
    End Sub

    ''' <summary>
    ''' Wenn Change und Tracking auf Application - Ebene liegen, müssen auch aufgrund von Änderungen 
    ''' in ExtraListItems Begin/EndTracking aufgerufen werden
    ''' </summary>
    Private Sub extraList_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Handlers are removed before the status returns to Stopped. An event arriving in Stopped
        ' means a handler is still attached.
        If _enuTrackingStatus = TrackingStatus.Stopped Then
            'Dieser Fall darf nicht eintreten, denn der im EndTracking (auch .Cancel) ausgelöste
            'ApplyChanges-Aufruf muss ungeachtet der Collection-Änderung immer ausgeführt werden
            Throw New InvalidOperationException("Unerwarteter Fehler")
        End If

        ' During Stopping and Applying, collection changes are ignored.
        If IsTrackingInProgress Then
            RaiseEvent InvokeChange(Me, New InvokeChangeEventArgs(True))
        End If
    End Sub

    ''' <summary>
    ''' Bei Rekursiver Object-Behandlung
    ''' werden anhängende Objekte hier registriert, um bei Object - Änderung InvokeChange auszulösen
    ''' </summary>
    Private Sub Child_HasChangesChanged(sender As Object, e As EventArgs)
        If _enuTrackingStatus = TrackingStatus.Stopped Then
            'Dieser Fall darf nicht eintreten, denn der im EndTracking (auch .Cancel) ausgelöste
            'ApplyChanges-Aufruf wird ungeachtet der Collection-Änderung immer ausgeführt
            Throw New InvalidOperationException("Unerwarteter Fehler")
        End If

        If IsTrackingInProgress Then
            ' Only a change to HasChanges = True is forwarded. A child becoming unchanged raises
            ' nothing.
            If DirectCast(sender, IChangeTracking).HasChanges Then
                RaiseEvent InvokeChange(Me, New InvokeChangeEventArgs(True))
            End If
        End If
    End Sub

    Public Sub BeginTracking() Implements IChangeTrackingNode.BeginTracking
        ' Each call without parameters is a separate job with its own JobId.
        BeginTracking(Guid.NewGuid, True)
    End Sub

    Public Sub BeginTracking(ByVal JobId As System.Guid, ByVal Rekursiv As Boolean) Implements IChangeTrackingNode.BeginTracking
        SyncLock _objTrackingLock
            Select Case _enuTrackingStatus
                Case TrackingStatus.Stopping, TrackingStatus.Applying
                    Throw New InvalidOperationException($"Tracking nicht gestoppt ({_objToManage.GetType.FullName})")
                Case TrackingStatus.Starting, TrackingStatus.Started
                    ' A repeat call with the running JobId returns silently. A child reached a
                    ' second time through another property or list is therefore started only once.
                    ' Any other JobId throws.
                    If JobId = _objJobGuid Then Exit Sub
                    Throw New InvalidOperationException($"ChangeTracking-Struktur erlaubt kein multi-threading ({_objToManage.GetType.FullName})")
                Case TrackingStatus.Stopped
                    _enuTrackingStatus = TrackingStatus.Starting
                    _objJobGuid = JobId
                Case Else
                    Throw New InvalidOperationException("Unerwarteter Fehler")
            End Select
        End SyncLock

        Try
        'Verwaltet werden nur eigene und gescopte Property-Werte, die üblichen CollectionChanged-Events der Collection selbst
        'aber nicht die der beinhalteten Elements
        If Rekursiv Then
            'Eigene Properties
            For Each InstancePropInfo In getPublInstPropsOfICT()
                Dim listOfAttr() = InstancePropInfo.GetCustomAttributes(GetType(IChangeTrackingAttr), True)
                Dim value As IChangeTracking = getIChangeTrackingObjectFromProperty(InstancePropInfo)
                If value IsNot Nothing Then
                    ' Rekursiv is true when the property has no IChangeTrackingAttr or its first
                    ' attribute has Mode.Complete. Any other mode still tracks the value, but only
                    ' if it is enumerable.
                    trackChild(value, JobId, listOfAttr.Count = 0 OrElse DirectCast(listOfAttr(0), IChangeTrackingAttr).Mode = Mode.Complete)
                End If
            Next
            'ExtraList
            If _objExtraListItems IsNot Nothing Then
                For Each element In _objExtraListItems
                    Dim iElement = TryCast(element, IChangeTracking)
                    If iElement IsNot Nothing Then
                        trackChild(iElement, JobId, True)
                    End If
                Next
            End If
        End If

        ' The collection handler is attached even without Rekursiv. Collection changes always
        ' raise InvokeChange while tracking runs.
        If _objExtraListNotify IsNot Nothing Then
            AddHandler _objExtraListNotify.CollectionChanged, AddressOf Me.extraList_CollectionChanged
        End If

        ' Additional objects follow the same Rekursiv rule as properties.
        For Each iElement In _objAdditionalListItems
            trackChild(iElement, JobId, Rekursiv)
        Next
        Catch
            ' Already started children are ended again and the node returns to Stopped.
            _enuTrackingStatus = TrackingStatus.Stopping
            untrackAllChildren(JobId, False)
            If _objExtraListNotify IsNot Nothing Then
                RemoveHandler _objExtraListNotify.CollectionChanged, AddressOf Me.extraList_CollectionChanged
            End If
            _enuTrackingStatus = TrackingStatus.Stopped
            Throw
        End Try

        ' Set outside the lock. Until here, calls with another JobId see Starting and throw.
        _enuTrackingStatus = TrackingStatus.Started
    End Sub

    ''' <summary>
    ''' Liefert nur die einmal erfassen ChangeTracking-Properties
    ''' </summary>
    Private Function getPublInstPropsOfICT() As List(Of Reflection.PropertyInfo)
        ' The property list is built once per node from the runtime type of _objToManage and
        ' reused on every later BeginTracking.
        If _objPublInstPropsOfICT Is Nothing Then
            _objPublInstPropsOfICT = New List(Of Reflection.PropertyInfo)
            For Each InstanceProperty In _objToManage.GetType.GetProperties(Reflection.BindingFlags.Public Or
                                                                            Reflection.BindingFlags.Instance)
                'Instance - Properties ohne parameter und lesbare
                'FK ausnehmen
                If InstanceProperty.GetIndexParameters.Count <= 0 AndAlso
                InstanceProperty.CanRead AndAlso
                Not (Not InstanceProperty.PropertyType.IsAssignableFrom(GetType(IChangeTracking)) And
                     Not GetType(IChangeTracking).IsAssignableFrom((InstanceProperty.PropertyType))) Then
                    Dim listOfAttr() = InstanceProperty.GetCustomAttributes(GetType(IChangeTrackingAttr), True)
                    'Attribut ohne Mode = None
                    If listOfAttr.Count <= 0 OrElse DirectCast(listOfAttr(0), IChangeTrackingAttr).Mode <> Mode.None Then
                        ' Properties marked with ForeignKeyAttribute are never tracked.
                        If InstanceProperty.GetCustomAttributes(GetType(ForeignKeyAttribute), True).Count <= 0 Then
                            _objPublInstPropsOfICT.Add(InstanceProperty)
                        End If
                    End If
                End If
            Next
        End If

        Return _objPublInstPropsOfICT
    End Function

    Public Sub ApplyChanges() Implements IChangeTrackingNode.ApplyChanges
        ApplyChanges(Guid.NewGuid)
    End Sub

    Public Sub ApplyChanges(ByVal JobId As System.Guid) Implements IChangeTrackingNode.ApplyChanges
        SyncLock _objTrackingLock
            Select Case _enuTrackingStatus
                Case TrackingStatus.Stopping, TrackingStatus.Stopped, TrackingStatus.Starting
                    Throw New InvalidOperationException("Tracking noch nicht gestartet")
                Case TrackingStatus.Started, TrackingStatus.Applying
                    ' A call with the JobId stored by the last Begin or Apply returns without
                    ' applying. Each apply job needs a fresh JobId.
                    If _objJobGuid = JobId Then
                        Exit Sub
                    ElseIf _enuTrackingStatus = TrackingStatus.Applying Then
                        Throw New InvalidOperationException("ChangeTracking-Struktur erlaubt kein multi-threading")
                    Else
                        _enuTrackingStatus = TrackingStatus.Applying
                        _objJobGuid = JobId
                    End If
                Case Else
                    Throw New InvalidOperationException("Unerwarteter Fehler")
            End Select
        End SyncLock

        ' Children are applied only when the managed object itself reports changes. Otherwise
        ' nothing is raised.
        If _objToManage.HasChanges Then
            'Bei der Applikation der Kind-Objekte ignorieren wir die Geschachtelten Begin/Apply/EndTracking
            'da Kinder ohnehin mit Apply/EndTracking arbeiten und Begin/ApplyChanges immer in Verbindung mit 
            'EndTracking stehen.
            applyAllChildren(JobId)
            'Invoke Objekt selbst und dann Tracking selbst (wg. neuem Hasch etc.)
            RaiseEvent InvokeChange(Me, New InvokeChangeEventArgs(False))
            RaiseEvent InvokeClear(Me, New EventArgs)
        End If

        _enuTrackingStatus = TrackingStatus.Started
    End Sub

    Public Sub EndTracking() Implements IChangeTrackingNode.EndTracking
        EndTracking(Guid.NewGuid, True)
    End Sub

    Public Sub EndTracking(ByVal InvokeClear As Boolean) Implements IChangeTrackingNode.EndTracking
        EndTracking(Guid.NewGuid, InvokeClear)
    End Sub

    Public Sub EndTracking(ByVal JobId As System.Guid, ByVal InvokeClear As Boolean) Implements IChangeTrackingNode.EndTracking
        SyncLock _objTrackingLock
            Select Case _enuTrackingStatus
                Case TrackingStatus.Starting, TrackingStatus.Applying
                    Throw New InvalidOperationException("Tracking nicht gestartet bzw. beim Übernehmen von Änderungen")
                ' Ending an already stopped node is allowed only with the JobId that stopped it.
                ' Other JobIds throw.
                Case TrackingStatus.Stopped, TrackingStatus.Stopping
                    If _objJobGuid = JobId Then
                        Exit Sub
                    Else
                        Throw New InvalidOperationException("ChangeTracking-Struktur erlaubt kein multi-threading")
                    End If
                Case TrackingStatus.Started
                    _enuTrackingStatus = TrackingStatus.Stopping
                    _objJobGuid = JobId
                Case Else
                    Throw New InvalidOperationException("Unerwarteter Fehler")
            End Select
        End SyncLock

        ' Children are ended while the status is Stopping, so any HasChangesChanged they raise on
        ' the way reaches Child_HasChangesChanged without throwing and without raising
        ' InvokeChange. The handler is removed only after the child's EndTracking.
        untrackAllChildren(JobId, InvokeClear)

        If _objExtraListNotify IsNot Nothing Then
            RemoveHandler _objExtraListNotify.CollectionChanged, AddressOf Me.extraList_CollectionChanged
        End If

        ' InvokeChange(False) is always raised on end. InvokeClear is raised only on request.
        RaiseEvent InvokeChange(Me, New InvokeChangeEventArgs(False))

        If InvokeClear Then
            RaiseEvent InvokeClear(Me, New EventArgs)
        End If

        _enuTrackingStatus = TrackingStatus.Stopped
    End Sub

    ''' <summary>
    ''' Liefert einen Wahrheitswert, ob ChangeTracking in Arbeit ist
    ''' </summary>
    Public ReadOnly Property IsTrackingInProgress() As Boolean Implements IChangeTrackingNode.IsTrackingInProgress
        Get
            ' Starting counts as in progress. Changes raised by children while BeginTracking is
            ' still attaching them already produce InvokeChange.
            Return _enuTrackingStatus = TrackingStatus.Started Or _enuTrackingStatus = TrackingStatus.Starting
        End Get
    End Property

    ''' <summary>
    ''' Adds an external object to the additional list to track (ChangeTracking o.ä.)
    ''' </summary>
    ''' <param name="item"></param>
    ''' <remarks>can only bei added outside the change-tracking process</remarks>
    Public Sub AddObject(item As IChangeTracking) Implements IChangeTrackingNode.AddObject
        SyncLock _objTrackingLock
            ' Objects can only be added while stopped, so a running job never sees the list
            ' change. Duplicates are ignored.
            If _enuTrackingStatus <> TrackingStatus.Stopped Then
                Throw New InvalidOperationException("Objekte können nur außerhalb des Trackingprozesses hinzugefügt werden")
            End If
            If Not _objAdditionalListItems.Contains(item) Then
                _objAdditionalListItems.Add(item)
            End If
        End SyncLock
    End Sub

End Class
