' Records the ID, timestamp guid and created/modified values of a whole graph of data objects,
' then writes them back onto matching objects later. The constructors walk the graph in gather
' mode. That walk only subscribes six change handlers per node, and these fill Data, keyed by each
' node's Guid, whenever a value changes. RefreshObject and RefreshObjects walk the graph again in
' restore mode and copy every recorded non-null value onto the node with the same Guid. The walk
' reaches further objects through GetAdditionalObjectsForResult and through reflection over public
' properties. Visited sets keep it from looping.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContractAttribute(), KnownType(GetType(Result.ResultData))>
Public Class Result

#Region "Member"

    ''' <summary>
    ''' Guids already handled in the current walk, so a node reached by several routes or through a
    ''' cycle is processed once.
    ''' </summary>
    Private _genVisited As HashSet(Of Guid)
    ''' <summary>
    ''' Shared by the change handlers and the restore walk so that they never write Data at the same
    ''' time.
    ''' </summary>
    Private _objRestoreLock As Object
    ''' <summary>
    ''' Set by a restore walk when a visited node has no entry in Data, and returned by
    ''' RefreshKeysSwitcher.
    ''' </summary>
    Private _booNotAllItemsFound As Boolean
    ''' <summary>
    ''' Lists, enumerables and objects whose properties have already been scanned, so cyclic
    ''' property references end the walk.
    ''' </summary>
    Private _genVisitedMembers As HashSet(Of Object)

#End Region

#Region "Constructor"

    Protected Friend Sub New()
        Me.Data = New Dictionary(Of Guid, ResultData)
        Initialize()
    End Sub

    ''' <summary>
    ''' Builds only the working state that isn't serialized, and leaves Data untouched.
    ''' </summary>
    Private Sub Initialize()
        _genVisited = New HashSet(Of Guid)
        _objRestoreLock = New Object
        _booNotAllItemsFound = False
        _genVisitedMembers = New HashSet(Of Object)
    End Sub

    ''' <summary>
    ''' Gather mode only attaches handlers, so Data stays empty until the nodes raise their change
    ''' events after construction.
    ''' </summary>
    Sub New(ResultForObject As IDataObjectBase)
        Me.New()
        Me.visitSingleNode(ResultForObject, True)
    End Sub

    Sub New(ResultForObjects As IObjectList(Of IDataObjectBase))
        Me.New()
        Me.visitNodeCollection(ResultForObjects, True)
    End Sub

    Sub New(ResultForObjects As IEnumerable(Of IDataObjectBase))
        Me.New()
        Me.visitNodeElements(ResultForObjects, True)
    End Sub

#End Region

#Region "Knoten besuchen"

    ''' <summary>
    ''' The Guid is added to the visited set before the additional objects and members are recursed
    ''' into, so a path that leads back to this node stops at the first check.
    ''' </summary>
    Private Sub visitSingleNode(node As IDataObjectBase, gather As Boolean)
        If _genVisited.Contains(node.Guid) Then Exit Sub

        If gather Then
            AddHandler node.IDChanged, AddressOf addIdToData
            AddHandler node.TimestampGuidChanged, AddressOf addTimestampGuidToData
            AddHandler node.CreatedByChanged, AddressOf addCreatedByToData
            AddHandler node.CreatedDateChanged, AddressOf addCreatedDateToData
            AddHandler node.LastModifiedByChanged, AddressOf addLastModifiedByToData
            AddHandler node.LastModifiedDateChanged, AddressOf addLastModifiedDateToData
        Else
            ' For example, an entry with only ID = 42 recorded sets node.ID to 42 and leaves the
            ' other five values as they are.
            If Data.ContainsKey(node.Guid) Then
                If Data(node.Guid).ID.HasValue Then
                    node.ID = Data(node.Guid).ID.Value
                End If
                If Data(node.Guid).TimestampGuid.HasValue Then
                    node.TimestampGuid = Data(node.Guid).TimestampGuid.Value
                End If
                If Data(node.Guid).CreatedBy.HasValue Then
                    node.CreatedBy = Data(node.Guid).CreatedBy.Value
                End If
                If Data(node.Guid).CreatedDate.HasValue Then
                    node.CreatedDate = Data(node.Guid).CreatedDate.Value
                End If
                If Data(node.Guid).LastModifiedBy.HasValue Then
                    node.LastModifiedBy = Data(node.Guid).LastModifiedBy.Value
                End If
                If Data(node.Guid).LastModifiedDate.HasValue Then
                    node.LastModifiedDate = Data(node.Guid).LastModifiedDate.Value
                End If
                node.RefreshObjectByResult(Me)
            Else
                _booNotAllItemsFound = True
            End If
        End If
        _genVisited.Add(node.Guid)
        Dim additionalObjects = node.GetAdditionalObjectsForResult

        If additionalObjects IsNot Nothing Then
            For Each n In additionalObjects
                Me.visitSingleNode(n, gather)
            Next
        End If

        visitMembers(node, gather)

    End Sub

    ''' <summary>
    ''' The list object's own public properties are scanned first, and then each non-null element is
    ''' dispatched by its type.
    ''' </summary>
    Private Sub visitNodeCollection(nodes As IObjectList(Of IDataObjectBase), gather As Boolean)
        visitMembers(nodes, gather)

        For Each n In nodes
            If n Is Nothing Then Continue For
            visitSwitcher(n, gather)
        Next
    End Sub

    Private Sub visitNodeElements(nodes As IEnumerable(Of IDataObjectBase), gather As Boolean)
        visitMembers(nodes, gather)

        For Each n In nodes
            If n Is Nothing Then Continue For
            visitSwitcher(n, gather)
        Next
    End Sub

    ''' <summary>
    ''' Reads every readable, non-indexed public instance property whose declared type is a
    ''' reference type other than String, and passes each non-null value to visitSwitcher.
    ''' </summary>
    Private Sub visitMembers(nodes As Object, gather As Boolean)
        If _genVisitedMembers.Contains(nodes) Then Exit Sub
        _genVisitedMembers.Add(nodes)
        For Each prop In nodes.GetType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            If prop.GetIndexParameters.Count > 0 Or Not prop.CanRead Then Continue For
            If prop.PropertyType.IsValueType Then Continue For
            If prop.PropertyType Is GetType(String) Then Continue For
            Dim obj = Nothing
            ' A getter that throws is treated as having no value, so one failing property doesn't
            ' stop the walk.
            Try
                obj = prop.GetValue(nodes, Nothing)
            Catch ex As Exception

            End Try
            If obj Is Nothing Then Continue For
            visitSwitcher(obj, gather)
        Next
    End Sub

    ''' <summary>
    ''' Tries the shapes in a fixed order: single data object, then IObjectList, then any
    ''' IEnumerable of data objects. A value that fits several shapes takes the first match.
    ''' Anything else is scanned for members only if it implements IObjectBase, which ends the walk
    ''' at other objects.
    ''' </summary>
    Private Sub visitSwitcher(nodeornodes As Object, gather As Boolean)
        Dim node As IDataObjectBase = TryCast(nodeornodes, IDataObjectBase)
        If node IsNot Nothing Then
            visitSingleNode(node, gather)
            Return
        End If
        Dim nodes As IObjectList(Of IDataObjectBase) = TryCast(nodeornodes, IObjectList(Of IDataObjectBase))
        If nodes IsNot Nothing Then
            visitNodeCollection(nodes, gather)
            Return
        End If
        Dim erw As IEnumerable(Of IDataObjectBase) = TryCast(nodeornodes, IEnumerable(Of IDataObjectBase))
        If erw IsNot Nothing Then
            visitNodeElements(erw, gather)
            Return
        End If
        If GetType(IObjectBase).IsAssignableFrom(nodeornodes.GetType) Then
            visitMembers(nodeornodes, gather)
        End If


    End Sub

    ''' <summary>
    ''' A handler fills one field at a time, so a new entry starts with every field Nothing.
    ''' </summary>
    Private Sub CheckDataEntry(ObjectGuid As Guid)
        If Not Data.ContainsKey(ObjectGuid) Then Data.Add(ObjectGuid, New ResultData)
    End Sub

    ''' <summary>
    ''' Each handler records only its own value under the sender's Guid. The sender must be an
    ''' IDataObjectBase, or the assignment throws.
    ''' </summary>
    Private Sub addIdToData(sender As Object, e As EventArgs)
        SyncLock _objRestoreLock
            Dim o As IDataObjectBase = sender
            CheckDataEntry(o.Guid)
            Data(o.Guid).ID = o.ID
        End SyncLock
    End Sub
    Private Sub addTimestampGuidToData(sender As Object, e As EventArgs)
        SyncLock _objRestoreLock
            Dim o As IDataObjectBase = sender
            CheckDataEntry(o.Guid)
            Data(o.Guid).TimestampGuid = o.TimestampGuid
        End SyncLock
    End Sub
    Private Sub addCreatedByToData(sender As Object, e As EventArgs)
        SyncLock _objRestoreLock
            Dim o As IDataObjectBase = sender
            CheckDataEntry(o.Guid)

            Data(o.Guid).CreatedBy = o.CreatedBy
        End SyncLock
    End Sub
    Private Sub addCreatedDateToData(sender As Object, e As EventArgs)
        SyncLock _objRestoreLock
            Dim o As IDataObjectBase = sender
            CheckDataEntry(o.Guid)

            Data(o.Guid).CreatedDate = o.CreatedDate
        End SyncLock
    End Sub
    Private Sub addLastModifiedByToData(sender As Object, e As EventArgs)
        SyncLock _objRestoreLock
            Dim o As IDataObjectBase = sender
            CheckDataEntry(o.Guid)

            Data(o.Guid).LastModifiedBy = o.LastModifiedBy
        End SyncLock
    End Sub
    Private Sub addLastModifiedDateToData(sender As Object, e As EventArgs)
        SyncLock _objRestoreLock
            Dim o As IDataObjectBase = sender
            CheckDataEntry(o.Guid)

            Data(o.Guid).LastModifiedDate = o.LastModifiedDate
        End SyncLock
    End Sub

#End Region

    ''' <summary>
    ''' Clears the visited sets and the flag so that the same Result can restore more than once. The
    ''' walk then runs inside the lock. Monitor locks are reentrant, so handlers raised on this
    ''' thread by the assignments in visitSingleNode can still enter. The function returns True when
    ''' any visited node had no entry in Data.
    ''' </summary>
    Protected Friend Function RefreshKeysSwitcher(nodeornodes As Object) As Boolean
        _genVisited.Clear()
        _genVisitedMembers.Clear()
        _booNotAllItemsFound = False
        SyncLock _objRestoreLock
            visitSwitcher(nodeornodes, False)
        End SyncLock

        Return Me._booNotAllItemsFound
    End Function

    Function RefreshObject(DataObject As IDataObjectBase) As Boolean
        Return RefreshKeysSwitcher(DataObject)
    End Function

    ''' <summary>
    ''' The sequence goes through visitSwitcher, so each element is handled as a data object, list
    ''' or enumerable by its runtime type.
    ''' </summary>
    Function RefreshObjects(DataObjects As IEnumerable(Of IDataObjectBase)) As Boolean
        Return RefreshKeysSwitcher(DataObjects)
    End Function

#Region "Data"

    ''' <summary>
    ''' Serialized state that maps each object's Guid to its recorded values, so a restore on the
    ''' other side matches objects by Guid alone.
    ''' </summary>
    <DataMember()>
    Friend Property Data As Dictionary(Of Guid, ResultData)

#End Region

#Region "Serialization"

    ''' <summary>
    ''' DataContractSerializer creates the object without running a constructor, so the sets and the
    ''' lock must be recreated here or they would be Nothing after a round trip.
    ''' </summary>
    <OnDeserializing()>
    Friend Sub Deserializing(context As StreamingContext)
        Initialize()
    End Sub

    ''' <summary>
    ''' Every field is nullable, so Nothing means "not recorded" and the restore walk leaves that
    ''' value on the node unchanged.
    ''' </summary>
    <DataContractAttribute()>
    Public Class ResultData

        <DataMember(Name:="id")>
        Public Property ID As Nullable(Of Integer)

        <DataMember(Name:="ts")>
        Public Property TimestampGuid As Nullable(Of Guid)

        <DataMember(Name:="cd")>
        Public Property CreatedDate As Nullable(Of Date)

        <DataMember(Name:="cb")>
        Public Property CreatedBy As Nullable(Of Integer)

        <DataMember(Name:="lmd")>
        Public Property LastModifiedDate As Nullable(Of Date)

        <DataMember(Name:="lmb")>
        Public Property LastModifiedBy As Nullable(Of Integer)
    End Class

#End Region

End Class
