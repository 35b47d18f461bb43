' Tracks changes across an object graph: a node wraps one IChangeTracking object and starts
' tracking on three sources, which are its readable IChangeTracking properties, optional extra
' list items and objects added through AddObject. It forwards their HasChangesChanged and
' CollectionChanged signals as InvokeChange events. BeginTracking, ApplyChanges and EndTracking
' each recurse into the tracked children through their ChangeTracking node and pass one job id
' down the tree. A status machine under a lock decides which call may run, and a repeated call
' with the current job id returns at once, so a node reached twice in one job runs only once.
' Calls go BeginTracking, then any number of ApplyChanges, then EndTracking; AddObject works only
' while stopped.
Imports System.Reflection
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.ComponentModel

''' <summary>
''' Verwaltet die Struktur-Knoten für das Change-Tracking
''' </summary>
Public Class ChangeTrackingNode
    Implements IChangeTrackingNode

    ''' <summary>
    ''' Manages the Tracking Process
    ''' </summary>
    Private Enum TrackingStatus
        ''' <summary>
        ''' The Tracking Process is not started
        ''' </summary>
        Stopped
        ''' <summary>
        ''' Tracking Process is going to start
        ''' </summary>
        Starting
        ''' <summary>
        ''' Tracking Process is running
        ''' </summary>
        Started
        ''' <summary>
        ''' Tracking Process is going to manage,check,write,convert etc. changes
        ''' </summary>
        Stopping
        ''' <summary>
        ''' Tracking is in process, changes are applied
        ''' </summary>
        Applying
    End Enum
    ''' <summary>
    ''' Definiert die Rückgabeparameter für die BeginTracking, ApplyChanges, Cancel, EndTracking- Aktionen des parent-Objektes,
    ''' Aktionen eines ChangeTrackingNode fungieren als Quittung für die übergeordnete Objekt eines Strukturknotens
    ''' </summary>
    Public Enum InvokeTrackingSender
        BeginTracking
        ApplyChanges
        Cancel
        EndTracking
    End Enum

    ''' <summary>
    ''' The object whose properties are scanned by reflection and whose HasChanges decides whether
    ''' ApplyChanges does anything.
    ''' </summary>
    Private _objToManage As IChangeTracking

    ''' <summary>
    ''' Extra list and its change notifier; both are set together by the second constructor, or both
    ''' stay Nothing.
    ''' </summary>
    Private _objExtraListNotify As System.Collections.Specialized.INotifyCollectionChanged = Nothing
    Private _objExtraListItems As System.Collections.IEnumerable = Nothing
    ''' <summary>
    ''' Objects registered through AddObject; they are tracked on every BeginTracking, with the
    ''' caller's Rekursiv flag.
    ''' </summary>
    Private _objAdditionalListItems As New List(Of IChangeTracking)
    ''' <summary>
    ''' Property list filled on first use by getPublInstPropsOfICT and then reused for the life of
    ''' the node.
    ''' </summary>
    Private _objPublInstPropsOfICT As List(Of PropertyInfo) = Nothing
    Private _objTrackingLock As New Object
    Private _enuTrackingStatus As TrackingStatus = TrackingStatus.Stopped
    ''' <summary>
    ''' Job id of the current or last operation; a call with the same id is treated as a repeat, and
    ''' a different id while busy is rejected.
    ''' </summary>
    Private _objJobGuid As Guid

    ''' <summary>
    ''' Raised with True when a tracked child or the extra list reports a change, and with False
    ''' after ApplyChanges or EndTracking.
    ''' </summary>
    Public Event InvokeChange As EventHandler(Of InvokeChangeEventArgs) Implements IChangeTrackingNode.InvokeChange
    Public Event InvokeClear As EventHandler(Of EventArgs) Implements IChangeTrackingNode.InvokeClear

    Public Sub New(toManage As IChangeTracking)
        If toManage Is Nothing Then Throw New ArgumentNullException("toManage")
        _objToManage = toManage
    End Sub

    Public Sub New(toManage As IChangeTracking, extraListItems As System.Collections.IEnumerable, extraListNotify As System.Collections.Specialized.INotifyCollectionChanged)
        If toManage Is Nothing Then Throw New ArgumentNullException("toManage")
        If extraListItems Is Nothing Then Throw New ArgumentNullException("extraListItems")
        If extraListNotify Is Nothing Then Throw New ArgumentNullException("extraListNotify")
        _objToManage = toManage
        _objExtraListItems = extraListItems
        _objExtraListNotify = extraListNotify
    End Sub

#Region " Managing "

    Private Function getIChangeTrackingObjectFromProperty(prop As PropertyInfo) As IChangeTracking
        ' Reads the property on the managed object; a value that is Nothing or does not implement
        ' IChangeTracking gives Nothing, and the caller skips it.
        Return TryCast(prop.GetValue(_objToManage, Nothing), IChangeTracking)
    End Function

    ''' <summary>
    ''' Children whose BeginTracking succeeded; EndTracking and ApplyChanges reach them only through
    ''' this list.
    ''' </summary>
    Private _objTrackedObjects As New List(Of IChangeTracking)

    Private Sub trackChild(ByVal value As IChangeTracking, JobId As Guid, Rekursiv As Boolean)
        ' A non-recursive child is tracked only if it is enumerable; for example, a plain object
        ' under a non-Complete attribute is skipped entirely.
        If Rekursiv OrElse GetType(System.Collections.IEnumerable).IsAssignableFrom(value.GetType()) Then
            ' The handler is attached before the child starts so that changes raised while it
            ' starts are already forwarded.
            AddHandler value.HasChangesChanged, AddressOf Child_HasChangesChanged
            Try
                value.ChangeTracking.BeginTracking(JobId, Rekursiv)
            Catch
                ' If the child fails to start, the handler is detached again and the child is not
                ' added to the list, so the rollback in BeginTracking will not end it.
                RemoveHandler value.HasChangesChanged, AddressOf Child_HasChangesChanged
                Throw
            End Try
            _objTrackedObjects.Add(value)
        End If
    End Sub

    Private Sub untrackAllChildren(JobId As Guid, InvokeClear As Boolean)
        For Each child In _objTrackedObjects
            ' Passes the same job id down, so a child shared by two parents is ended once and
            ' later calls return.
            child.ChangeTracking.EndTracking(JobId, InvokeClear)
            RemoveHandler child.HasChangesChanged, AddressOf Child_HasChangesChanged
        Next child
        ' Clearing lets the next BeginTracking rebuild the list without duplicates.
        _objTrackedObjects.Clear()
    End Sub

    Private Sub applyAllChildren(JobId As Guid)
        For Each childToManage In _objTrackedObjects
            childToManage.ChangeTracking.ApplyChanges(JobId)
        Next
    End Sub

    Private Sub extraList_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If _enuTrackingStatus = TrackingStatus.Stopped Then Throw New InvalidOperationException("Unerwarteter Fehler")
        If Me.IsTrackingInProgress Then
            ' Any list change counts, including adds and removes; items added now are not tracked
            ' until the next BeginTracking.
            RaiseEvent InvokeChange(Me, New InvokeChangeEventArgs(True))
        End If
    End Sub

    Private Sub Child_HasChangesChanged(sender As Object, e As EventArgs)
        If _enuTrackingStatus = TrackingStatus.Stopped Then Throw New InvalidOperationException("Unerwarteter Fehler")
        ' Only a change to HasChanges = True is forwarded; a child falling back to no changes
        ' raises nothing here.
        If Me.IsTrackingInProgress AndAlso DirectCast(sender, IChangeTracking).HasChanges Then
            RaiseEvent InvokeChange(Me, New InvokeChangeEventArgs(True))
        End If
    End Sub
#End Region

#Region " Tracking - Start "

    Public Sub BeginTracking() Implements IChangeTrackingNode.BeginTracking
        ' A fresh job id makes this a new top-level job that starts the whole tree recursively.
        BeginTracking(Guid.NewGuid, True)
    End Sub

    ''' <summary>
    ''' Rekursiv : Beginnt mit Track für alle Childs , die dem Tracking Manager subscriben werden sollen
    ''' </summary>
    ''' <param name="Rekursiv">true ,falls Durchlauf für alle Untobjekte in getrackte Properties, erforderlich false</param>
    Public Sub BeginTracking(ByVal JobId As Guid, ByVal Rekursiv As Boolean) Implements IChangeTrackingNode.BeginTracking
        SyncLock _objTrackingLock
            Select Case _enuTrackingStatus
                Case TrackingStatus.Stopping, TrackingStatus.Applying
                    Throw New InvalidOperationException(String.Format("Tracking nicht gestoppt ({0})", _objToManage.GetType.FullName))
                Case TrackingStatus.Started, TrackingStatus.Starting
                    ' The same job id means this node was already reached in this job, so it
                    ' returns silently; any other id while starting or started is refused.
                    If Not JobId = _objJobGuid Then Throw New InvalidOperationException(String.Format("ChangeTracking-Struktur erlaubt kein multi-threading ({0})", _objToManage.GetType.FullName)) Else Exit Sub
                Case TrackingStatus.Stopped
                    ' Starting already counts as in progress, so child events raised while the
                    ' children start are forwarded.
                    _enuTrackingStatus = TrackingStatus.Starting
                    _objJobGuid = JobId
                Case Else
                    Throw New InvalidOperationException("Unerwarteter Fehler")
            End Select
        End SyncLock

        Try
        'verarbeitung
        If Rekursiv Then
            ' Only the properties that pass the filter in getPublInstPropsOfICT are visited.
            For Each eigensch In Me.getPublInstPropsOfICT
                Dim customAttributes() = eigensch.GetCustomAttributes(GetType(IChangeTrackingAttr), True)
                Dim child As IChangeTracking = getIChangeTrackingObjectFromProperty(eigensch)
                If child IsNot Nothing Then
                    ' Recursion is full when there is no attribute or the mode is Complete; any
                    ' other mode passes False, so trackChild keeps only enumerable values.
                    trackChild(child, JobId, (customAttributes.Count = 0) OrElse (DirectCast(customAttributes(0), IChangeTrackingAttr).Mode = Mode.Complete))
                End If
            Next
            If Me._objExtraListItems IsNot Nothing Then
                ' Extra list items are always tracked recursively, whatever the attribute rules
                ' say.
                For Each element In Me._objExtraListItems
                    Dim itemAsChangeTracking = TryCast(element, IChangeTracking)
                    If itemAsChangeTracking IsNot Nothing Then trackChild(itemAsChangeTracking, JobId, True)
                Next
            End If
        End If
        ' The list notifier is attached even in non-recursive mode, so list changes are still
        ' reported.
        If Me._objExtraListNotify IsNot Nothing Then AddHandler Me._objExtraListNotify.CollectionChanged, AddressOf extraList_CollectionChanged
        For Each element In _objAdditionalListItems
            trackChild(element, JobId, Rekursiv)
        Next
        Catch
            ' Undo the partial start so the node returns to Stopped.
            _enuTrackingStatus = TrackingStatus.Stopping
            ' Ends the children already started under this job id; False keeps them from raising
            ' InvokeClear during the rollback.
            untrackAllChildren(JobId, False)
            If Me._objExtraListNotify IsNot Nothing Then RemoveHandler Me._objExtraListNotify.CollectionChanged, AddressOf extraList_CollectionChanged
            _enuTrackingStatus = TrackingStatus.Stopped
            Throw
        End Try

        ' Started is set only after every child has started without an exception.
        _enuTrackingStatus = TrackingStatus.Started
    End Sub

    Public Sub AddObject(item As IChangeTracking) Implements IChangeTrackingNode.AddObject
        SyncLock _objTrackingLock
            If Not _enuTrackingStatus = TrackingStatus.Stopped Then Throw New InvalidOperationException("Objekte können nur außerhalb des Trackingprozesses hinzugefügt werden")
            ' Contains uses Equals, so an item added twice is kept once; new items take effect at
            ' the next BeginTracking.
            If Not _objAdditionalListItems.Contains(item) Then
                _objAdditionalListItems.Add(item)
            End If
        End SyncLock
    End Sub

    Private Function getPublInstPropsOfICT() As List(Of PropertyInfo)
        If _objPublInstPropsOfICT Is Nothing Then
            _objPublInstPropsOfICT = New List(Of PropertyInfo)
            For Each propInfo In _objToManage.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                ' Indexed properties and write-only properties cannot be read without arguments,
                ' so they are skipped.
                If propInfo.GetIndexParameters.Count > 0 Then Continue For
                If Not propInfo.CanRead Then Continue For
                ' Accepts property types in either direction, for example one declared as Object,
                ' which can hold IChangeTracking, or one that implements it.
                If Not (propInfo.PropertyType.IsAssignableFrom(GetType(IChangeTracking)) Or GetType(IChangeTracking).IsAssignableFrom(propInfo.PropertyType)) Then Continue For
                Dim customAttributes() = propInfo.GetCustomAttributes(GetType(IChangeTrackingAttr), True)
                ' A first attribute with Mode.None excludes the property from tracking altogether.
                If customAttributes.Count > 0 AndAlso DirectCast(customAttributes(0), IChangeTrackingAttr).Mode = Mode.None Then Continue For
                ' Properties marked with ForeignKeyAttribute are skipped.
                If propInfo.GetCustomAttributes(GetType(ForeignKeyAttribute), True).Count > 0 Then Continue For
                _objPublInstPropsOfICT.Add(propInfo)
            Next
        End If
        Return _objPublInstPropsOfICT
    End Function

#End Region

#Region " Tracking - Verarbeiten "

    Public Sub ApplyChanges() Implements IChangeTrackingNode.ApplyChanges
        ApplyChanges(Guid.NewGuid)
    End Sub

    Public Sub ApplyChanges(ByVal JobId As Guid) Implements IChangeTrackingNode.ApplyChanges
        SyncLock _objTrackingLock
            Select Case _enuTrackingStatus
                Case TrackingStatus.Stopped, TrackingStatus.Starting, TrackingStatus.Stopping
                    Throw New InvalidOperationException("Tracking noch nicht gestartet")
                Case TrackingStatus.Applying, TrackingStatus.Started
                    ' A new job moves the node from Started to Applying; a different job while
                    ' Applying is refused.
                    If Not _objJobGuid = JobId Then
                        If _enuTrackingStatus = TrackingStatus.Applying Then
                            Throw New InvalidOperationException("ChangeTracking-Struktur erlaubt kein multi-threading")
                        Else
                            _enuTrackingStatus = TrackingStatus.Applying
                            _objJobGuid = JobId
                        End If
                    Else
                        ' The same job id means the node was already applied in this job, so a
                        ' child shared by two parents is applied once.
                        Exit Sub
                    End If
                Case Else
                    Throw New InvalidOperationException("Unerwarteter Fehler")
            End Select
        End SyncLock

        'Verarbeitung
        If _objToManage.HasChanges Then
            'Rekursiv für alle Child-Tracks
            applyAllChildren(JobId)
            ' Children are applied first; then False and the clear event go to the parent, and
            ' only when the managed object had changes.
            RaiseEvent InvokeChange(Me, New InvokeChangeEventArgs(False))
            RaiseEvent InvokeClear(Me, New EventArgs)
        End If

        ' The node returns to Started, so ApplyChanges can run again until EndTracking.
        _enuTrackingStatus = TrackingStatus.Started
    End Sub

#End Region

#Region " Tracking - Stop "

    Public Sub EndTracking() Implements IChangeTrackingNode.EndTracking
        ' Uses a new job id, so on a node that is already stopped the id differs from the recorded
        ' one and the call throws.
        EndTracking(Guid.NewGuid, True)
    End Sub

    Public Sub EndTracking(ByVal InvokeClear As Boolean) Implements IChangeTrackingNode.EndTracking
        EndTracking(Guid.NewGuid, InvokeClear)
    End Sub

    ''' <summary>
    ''' Rekursiv, Beendet den Trackingprozess
    ''' </summary>
    ''' <param name="InvokeClear">Löst einen ClearTracking- Event als Signal für ParentChangeTrackingNode aus ,wenn erteilt</param>
    Public Sub EndTracking(ByVal JobId As Guid, ByVal InvokeClear As Boolean) Implements IChangeTrackingNode.EndTracking
        'überprüfung
        SyncLock _objTrackingLock
            Select Case _enuTrackingStatus
                Case TrackingStatus.Starting, TrackingStatus.Applying
                    Throw New InvalidOperationException("Tracking nicht gestartet bzw. beim Übernehmen von Änderungen")
                Case TrackingStatus.Stopped, TrackingStatus.Stopping
                    ' The same job id while stopped means this node was already ended in this job,
                    ' so it returns; a different id throws.
                    If Not _objJobGuid = JobId Then
                        Throw New InvalidOperationException("ChangeTracking-Struktur erlaubt kein multi-threading")
                    Else
                        Exit Sub
                    End If
                Case TrackingStatus.Started
                    ' The job id is recorded before the children end, so a repeat call during this
                    ' job returns at the check above.
                    _enuTrackingStatus = TrackingStatus.Stopping
                    _objJobGuid = JobId
                Case Else
                    Throw New InvalidOperationException("Unerwarteter Fehler")
            End Select
        End SyncLock
        'Verarbeitung 

        'Für alle Childnodes jetzt Rekursiv ausführen
        untrackAllChildren(JobId, InvokeClear)
        ' The list handler is removed after the children, while the status is still Stopping.
        If _objExtraListNotify IsNot Nothing Then RemoveHandler _objExtraListNotify.CollectionChanged, AddressOf extraList_CollectionChanged

        RaiseEvent InvokeChange(Me, New InvokeChangeEventArgs(False))
        If InvokeClear Then RaiseEvent InvokeClear(Me, New EventArgs)

        ' Stopped is set only at the end, so the node can be started again and AddObject is
        ' accepted.
        _enuTrackingStatus = TrackingStatus.Stopped
    End Sub
#End Region

#Region " Properties "

    Public ReadOnly Property IsTrackingInProgress As Boolean Implements IChangeTrackingNode.IsTrackingInProgress
        Get
            ' Starting counts as in progress, so events raised while the children start are
            ' forwarded.
            Return _enuTrackingStatus = TrackingStatus.Started Or _enuTrackingStatus = TrackingStatus.Starting
        End Get
    End Property

#End Region

End Class
