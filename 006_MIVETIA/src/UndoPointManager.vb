' Keeps a stack of snapshots of one managed IUndoableObject's public read/write property values so
' the object can be put back to an earlier point. The constructor reflects once over the object's
' public instance properties and sorts the eligible ones into a read-write list, which is
' snapshotted and restored, and a read-only list, which is only scanned for child IUndoableObject
' values. createUndoPoint pushes a snapshot and, when recursive, hands the same point to each
' child so the whole graph shares one Guid. undoToPoint, clearUndoToPoint and addChangedValues
' look the point up by that Guid, act on this object, then forward to the children recorded in the
' point. Undoing or clearing also discards every newer point, so points are consumed in stack
' order.
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Reflection
Imports System.ComponentModel.DataAnnotations.Schema

Public Class UndoPointManager

    ''' <summary>
    ''' One snapshot: a Guid shared by every manager in the graph, a name, the captured property
    ''' values, whether the point cascades, and the children present when it was made, plus a lazily
    ''' created string-keyed store for extra values.
    ''' </summary>
    Private Class UndoPoint
        Implements IUndoableObject.IUndoPoint

        ''' <summary>
        ''' A fresh point gets a new Guid, and Rekursiv keeps its field default of True; when the
        ''' caller chose non-recursive the child list is simply empty, so later cascades find
        ''' nothing to forward to.
        ''' </summary>
        Public Sub New(Name As String, Data As Dictionary(Of PropertyInfo, Object), ByVal ListUndoableObjects As List(Of IUndoableObject))
            _objGuid = Guid.NewGuid()
            _strName = Name
            _objData = Data
            _objUndoableObjects = New ReadOnlyCollection(Of IUndoableObject)(ListUndoableObjects)
        End Sub

        ''' <summary>
        ''' A linked point reuses the parent point's Guid and name, so getUndoPointByGuid in each
        ''' child manager finds it under the same identity.
        ''' </summary>
        Public Sub New(UndoPoint As IUndoableObject.IUndoPoint, Data As Dictionary(Of PropertyInfo, Object), ByVal ListUndoableObjects As List(Of IUndoableObject), ByVal Rekursiv As Boolean)
            _objGuid = UndoPoint.Guid
            _strName = UndoPoint.Name
            _objData = Data
            _objUndoableObjects = New ReadOnlyCollection(Of IUndoableObject)(ListUndoableObjects)
            _booRekursiv = Rekursiv
        End Sub

        Private _objGuid As Guid

        Private _strName As String

        ''' <summary>
        ''' Keys are the PropertyInfo objects of the owning manager's read-write list, and values
        ''' are those properties' values at creation time.
        ''' </summary>
        Private _objData As Dictionary(Of PropertyInfo, Object)

        ''' <summary>
        ''' Stays Nothing until the first AddValue call.
        ''' </summary>
        Private _objPrivateData As Dictionary(Of String, Object)

        Private _booRekursiv As Boolean = True

        Private _objUndoableObjects As ReadOnlyCollection(Of IUndoableObject)

        Public ReadOnly Property Guid As Guid Implements IUndoableObject.IUndoPoint.Guid
            Get
                Return _objGuid
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IUndoableObject.IUndoPoint.Name
            Get
                Return _strName
            End Get
        End Property

        Public ReadOnly Property Data As Dictionary(Of PropertyInfo, Object)
            Get
                Return _objData
            End Get
        End Property

        Public ReadOnly Property Rekursiv As Boolean Implements IUndoableObject.IUndoPoint.Rekursiv
            Get
                Return _booRekursiv
            End Get
        End Property

        Public ReadOnly Property UndoableObjects As ReadOnlyCollection(Of IUndoableObject) Implements IUndoableObject.IUndoPoint.UndoableObjects
            Get
                Return _objUndoableObjects
            End Get
        End Property

        Public Sub AddValue(ByVal Key As String, ByVal Value As Object) Implements IUndoableObject.IUndoPoint.AddValue
            If _objPrivateData Is Nothing Then
                _objPrivateData = New Dictionary(Of String, Object)()
            End If
            ' Indexer assignment overwrites an existing key instead of throwing on a duplicate.
            _objPrivateData(Key) = Value
        End Sub

        Public Function GetValue(Of T)(ByVal Key As String) As T Implements IUndoableObject.IUndoPoint.GetValue
            ' Throws when nothing was ever added. A missing key in an existing store throws from
            ' the dictionary indexer instead.
            If _objPrivateData Is Nothing Then Throw New InvalidOperationException("Keine Values verfügbar")

            Return DirectCast(_objPrivateData(Key), T)
        End Function

        Public Function GetPropertyValue(Of T)(ByVal PropertyName As String) As T Implements IUndoableObject.IUndoPoint.GetPropertyValue
            ' Like makes PropertyName a pattern, so "Na*" matches a property called Name. If
            ' several properties match, the first in dictionary enumeration order wins.
            Dim objItemList = From p In Data Where p.Key.Name Like PropertyName
            Dim objItem = objItemList.Select(Function(p) p.Value).FirstOrDefault()
            ' A stored Nothing and a missing property both return Nothing, which becomes the
            ' default of T, e.g. 0 for Integer.
            If objItem IsNot Nothing Then
                Return DirectCast(objItem, T)
            Else
                Return Nothing
            End If
        End Function

        Public Sub AddChangedValue(Of T)(ByVal Key As String, ByVal Value As T, ByVal ChangedValues As List(Of IChangedValue), ByVal PropertyPath As String, ByVal PropertyName As String) Implements IUndoableObject.IUndoPoint.AddChangedValue
            ' GetValue throws if Key was never added. A change is recorded only when the stored
            ' value and Value differ by Object.Equals.
            Dim objOldVal As T = GetValue(Of T)(Key)
            If Object.Equals(objOldVal, Value) Then Return
            ChangedValues.Add(New ChangedValue(PropertyPath, PropertyName, objOldVal, Value))
        End Sub

    End Class

    ''' <summary>
    ''' Pairs a child undoable with the name of the property holding it, so addChangedValues can
    ''' build the child's property path.
    ''' </summary>
    Private Class UndoableHelper

        Public Property Undoable As IUndoableObject

        Public Property PropertyName As String

    End Class

    Private _objToManage As IUndoableObject

    ''' <summary>
    ''' Only these properties are snapshotted by getSnapshotData and written back by
    ''' setFromSnapshotData.
    ''' </summary>
    Private _objPublInstPropsReadWrite As New List(Of PropertyInfo)

    ''' <summary>
    ''' Never snapshotted. They are read only to find child IUndoableObject values such as
    ''' collections.
    ''' </summary>
    Private _objPublInstPropsReadOnly As New List(Of PropertyInfo)

    ''' <summary>
    ''' The top is the newest point, and getUndoPointByGuid searches from the top down.
    ''' </summary>
    Private _objUndoStack As New Stack(Of UndoPoint)

    Public Sub New(ByVal ToManage As IUndoableObject)
        _objToManage = ToManage
        ' Fills both property lists, which every other member relies on. They are built once, so
        ' the set of properties is fixed for this manager's lifetime.
        initialize()
    End Sub

    Private Sub initialize()
        For Each Prop In _objToManage.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            Dim objAttrs As Object() = Prop.GetCustomAttributes(GetType(IUndoableAttr), True)
            ' Wenn Property per IUndoable als nicht zu beachten markiert ist
            If objAttrs.Count > 0 Then
                Dim objIUndoable As IUndoableAttr = CType(objAttrs.First(), IUndoableAttr)
                ' Mode.None excludes the property from both lists, so it is neither snapshotted
                ' nor searched for children.
                If objIUndoable.Mode = Mode.None Then
                    Continue For
                End If
            End If
            ' Wenn Property Navigation ist nicht zu beachten
            If Prop.GetCustomAttributes(GetType(ForeignKeyAttribute), True).Count > 0 Then
                ' Properties carrying the data-annotations ForeignKeyAttribute are skipped
                ' entirely.
                Continue For
            End If
            ' Indexers sind nicht möglich (UndoPoint kann nicht zuverlässig die Referenz filtern)
            If Prop.GetIndexParameters().Count > 0 Then
                Continue For
            End If
            ' Wenn Property readonly ist und Referenztyp (= ersetzt setter), dann Items behandeln, sonst ignorieren
            Dim objPropType = Prop.PropertyType
            ' A read-only value type or string cannot hold a child undoable, so it is dropped. A
            ' read-only reference type is kept so its contents can be handled as a child.
            If Prop.CanWrite = False _
                AndAlso (objPropType.IsValueType Or objPropType.Equals(GetType(String))) _
                Then
                Continue For
            End If
            ' Properties welche nicht gelesen werden können, werden ignoriert
            If Prop.CanRead = False Then
                Continue For
            End If
            ' ReadOnly verarbeiten
            If Prop.CanWrite = False Then
                _objPublInstPropsReadOnly.Add(Prop)
                ' ReadWrite verarbeiten
            Else
                ' Kontrollieren ob auch ein Setter zur Verfügung steht
                Dim objAccessors = Prop.GetAccessors()
                ' GetAccessors without arguments returns only public accessors, so a property
                ' whose setter is not public (CanWrite is still True) is left out of both lists.
                If objAccessors.Where(Function(acc) acc.Name.StartsWith("set", StringComparison.OrdinalIgnoreCase)).Count > 0 Then
                    _objPublInstPropsReadWrite.Add(Prop)
                End If
            End If
        Next
    End Sub

    Private Function getIUndoableObjectFromProperty(ByVal prop As PropertyInfo) As IUndoableObject
        ' Reads the current value on every call and returns Nothing when the value is Nothing or
        ' does not implement IUndoableObject.
        Return TryCast(prop.GetValue(_objToManage, Nothing), IUndoableObject)
    End Function

    ''' <summary>
    ''' Without an IUndoableAttr a property counts as recursive; with one, only Mode.Complete does.
    ''' </summary>
    Private Shared Function isUndoableRekursiv(ByVal Prop As PropertyInfo) As Boolean
        Dim objAttrs As Object() = Prop.GetCustomAttributes(GetType(IUndoableAttr), True)
        If objAttrs.Count > 0 Then
            Dim objIUndoable As IUndoableAttr = CType(objAttrs.First(), IUndoableAttr)
            If objIUndoable.Mode <> Mode.Complete Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Finds the property that currently holds Undoable, checking read-only properties first, and
    ''' uses that property's attribute. Matching goes through Undoable.Equals. Returns False when no
    ''' property holds it.
    ''' </summary>
    Private Function isUndoableRekursiv(ByVal Undoable As IUndoableObject) As Boolean
        ' find property with value of Undoable as reference

        Dim objProp = _objPublInstPropsReadOnly.Where(Function(p) Undoable.Equals(TryCast(p.GetValue(_objToManage, Nothing), IUndoableObject))).FirstOrDefault()
        If objProp Is Nothing Then
            objProp = _objPublInstPropsReadWrite.Where(Function(p) Undoable.Equals(TryCast(p.GetValue(_objToManage, Nothing), IUndoableObject))).FirstOrDefault()
        End If
        If objProp Is Nothing Then Return False

        ' IsUndoableRekursiv and return this
        Return isUndoableRekursiv(objProp)
    End Function

    Private Function getAllIUndoableObjectsFromAllProperties() As List(Of IUndoableObject)
        ' The HashSet keeps a child that sits in two properties from being listed, and later
        ' cascaded to, twice.
        Dim objResults As New HashSet(Of IUndoableObject)
        For Each Prop In _objPublInstPropsReadOnly
            Dim objIUndo As IUndoableObject = getIUndoableObjectFromProperty(Prop)
            If objIUndo IsNot Nothing Then
                ' A property whose type implements IEnumerable counts even when its attribute mode
                ' is not Complete, e.g. a list marked with another mode is still included.
                If isUndoableRekursiv(Prop) OrElse GetType(IEnumerable).IsAssignableFrom(Prop.PropertyType) Then
                    objResults.Add(objIUndo)
                End If
            End If
        Next
        For Each Prop In _objPublInstPropsReadWrite
            Dim objIUndo As IUndoableObject = getIUndoableObjectFromProperty(Prop)
            If objIUndo IsNot Nothing Then
                If isUndoableRekursiv(Prop) OrElse GetType(IEnumerable).IsAssignableFrom(Prop.PropertyType) Then
                    objResults.Add(objIUndo)
                End If
            End If
        Next
        Return New List(Of IUndoableObject)(objResults)
    End Function

    ''' <summary>
    ''' Applies the same filter as getAllIUndoableObjectsFromAllProperties but keeps the property
    ''' name and does not remove duplicates. The query is deferred, so property values are read when
    ''' the caller enumerates it.
    ''' </summary>
    Private Function GetUndoableHelperFromProperties() As IEnumerable(Of UndoableHelper)
        Dim objProps = From p In _objPublInstPropsReadOnly.Concat(_objPublInstPropsReadWrite)
                       Select New With {.Prop = p, .IUndo = getIUndoableObjectFromProperty(p)}
        Dim objKeyValues = From p In objProps
                           Where ((p.IUndo IsNot Nothing) _
                               AndAlso ((isUndoableRekursiv(p.Prop)) OrElse (GetType(IEnumerable).IsAssignableFrom(p.Prop.PropertyType))))
                           Select New UndoableHelper With {.PropertyName = p.Prop.Name, .Undoable = p.IUndo}
        Return objKeyValues
    End Function

    ''' <summary>
    ''' Linear walk from newest to oldest, returning Nothing when the Guid is absent.
    ''' </summary>
    Private Function getUndoPointByGuid(ByVal LinkGuid As Guid) As UndoPoint
        For Each ItemPoint In _objUndoStack
            If ItemPoint.Guid = LinkGuid Then
                Return ItemPoint
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores each value as returned, so for reference types only the reference is kept. Changes
    ''' inside such an object are restored only if that object is itself a child undoable.
    ''' </summary>
    Private Function getSnapshotData() As Dictionary(Of PropertyInfo, Object)
        Dim objResult As New Dictionary(Of PropertyInfo, Object)
        For Each Prop In _objPublInstPropsReadWrite
            objResult.Add(Prop, Prop.GetValue(_objToManage, Nothing))
        Next
        Return objResult
    End Function

    Private Sub setFromSnapshotData(ByVal Data As Dictionary(Of PropertyInfo, Object))
        ' Attempt to set properties in correct order with regard to the OrderNumber Attribute
        For Each Prop In _objPublInstPropsReadWrite.OrderBy(Function(p) GetOrderNumber(p))
            ' The snapshot was built from this same list, so every key exists. Setters run, with
            ' whatever side effects they have.
            Prop.SetValue(_objToManage, Data(Prop), Nothing)
        Next
    End Sub

    Private Shared Function GetOrderNumber(ByVal PropInfo As PropertyInfo) As Integer
        ' Check if we have an IUndoableAttr to sort from
        Dim objAttr As Object() = PropInfo.GetCustomAttributes(GetType(IUndoableAttr), True)
        If objAttr.Count > 0 Then
            Return CType(objAttr.First(), IUndoableAttr).OrderNumber
        End If
        ' Default Order is 0
        Return 0
    End Function

    ''' <summary>
    ''' Deferred query that compares each snapshot value with the current value by Object.Equals, so
    ''' references compare by identity unless Equals is overridden.
    ''' </summary>
    Private Function GetChangedValuesFromSnapshotData(ByVal Data As Dictionary(Of PropertyInfo, Object), ByVal PropertyPath As String) As IEnumerable(Of IChangedValue)
        Dim objKeyValues = From p In _objPublInstPropsReadWrite
                           Select PropInfo = p, oldVal = Data(p)
                           Select PropInfo, oldVal, newVal = PropInfo.GetValue(_objToManage, Nothing)
        Dim objResult = From p In objKeyValues
                        Where Not (Object.Equals(p.oldVal, p.newVal))
                        Select New ChangedValue(PropertyPath, p.PropInfo.Name, p.oldVal, p.newVal)
        Return objResult
    End Function

    ''' <summary>
    ''' Has no body, so the strings built at each call site are discarded.
    ''' </summary>
    Private Shared Sub Debug_WriteLine(ByVal Info As String)
    End Sub

    ''' <summary>
    ''' A point is valid when it is in this stack and, if recursive, every recorded child still
    ''' reachable here reports the point as available. Both current property values and snapshot
    ''' values are checked, because a child may have been replaced since the snapshot.
    ''' </summary>
    Public Function isUndoPointValid(ByVal UndoPoint As IUndoableObject.IUndoPoint) As Boolean
        Dim objPoint As UndoPoint = getUndoPointByGuid(UndoPoint.Guid)
        If objPoint Is Nothing Then Return False

        ' check if all sub undoables will return IsUndoPointValid() = true
        ' check all IUndoableObjects in Properties
        If objPoint.Rekursiv = True Then
            For Each Prop In _objPublInstPropsReadOnly
                Dim objValue As IUndoableObject = getIUndoableObjectFromProperty(Prop)
                If (objValue IsNot Nothing) _
                    AndAlso (objPoint.UndoableObjects.Contains(objValue)) _
                    AndAlso (((isUndoableRekursiv(Prop)) = True) Or (GetType(IEnumerable).IsAssignableFrom(Prop.PropertyType) = True)) _
                    AndAlso (objValue.IsUndoPointAvailable(objPoint) = False) _
                    Then
                    Return False
                End If
            Next

            ' check all IUndoableObjects in Data
            For Each Cell In objPoint.Data
                Dim objValue As IUndoableObject = TryCast(Cell.Value, IUndoableObject)
                If (objValue IsNot Nothing) _
                    AndAlso (objPoint.UndoableObjects.Contains(objValue)) _
                    AndAlso (((isUndoableRekursiv(Cell.Key)) = True) Or (GetType(IEnumerable).IsAssignableFrom(Cell.Key.PropertyType) = True)) _
                    AndAlso (objValue.IsUndoPointAvailable(objPoint) = False) _
                    Then
                    Return False
                End If
            Next
        End If

        ' all fine
        Return True
    End Function

    ''' <summary>
    ''' Linking passes UndoPoint and requires Name to be Nothing, because the name comes from the
    ''' linked point. The existing-Guid check stops a cyclic object graph from recursing without
    ''' end.
    ''' </summary>
    Public Function createUndoPoint(ByVal Name As String, ByVal UndoPoint As IUndoableObject.IUndoPoint, ByVal Rekursiv As Boolean) As IUndoableObject.IUndoPoint
        ' validate UndoPoint
        If Not (UndoPoint Is Nothing) Then
            If Not (Name Is Nothing) Then Throw New ArgumentException("Bei einem LinkedUndoPoint kann der Name nicht gesetzt werden")
            Dim objPoint As UndoPoint = getUndoPointByGuid(UndoPoint.Guid)
            If Not (objPoint Is Nothing) Then
                Throw New ArgumentException(String.Format("Kann keinen UndoPoint erstellen der bereits existiert. Um vor einem StackOverflow zu schützen wird abgebrochen (bei Objekttyp {0}) .", _objToManage.GetType().FullName), "UndoPoint")
            End If
        End If

        ' create UndoPoint and save data
        Dim objData As Dictionary(Of PropertyInfo, Object) = getSnapshotData()
        Dim objListObjects As List(Of IUndoableObject)
        ' Non-recursive means no child is collected, so no child receives this point.
        If Rekursiv Then
            objListObjects = getAllIUndoableObjectsFromAllProperties()
        Else
            objListObjects = New List(Of IUndoableObject)()
        End If
        Dim objNewPoint As UndoPoint
        If UndoPoint Is Nothing Then
            objNewPoint = New UndoPoint(Name, objData, objListObjects)
        Else
            objNewPoint = New UndoPoint(UndoPoint, objData, objListObjects, Rekursiv)
        End If
        Debug_WriteLine(String.Format("createUndoPoint: {0} {1}", objNewPoint.Guid, _objToManage.GetType().FullName.ToString()))
        ' Pushing before calling the children means a cycle that reaches this manager again finds
        ' the Guid and throws at the existence check above.
        _objUndoStack.Push(objNewPoint)
        For Each Item As IUndoableObject In objListObjects
            ' Each child gets the same point object, with its recursion flag taken from the
            ' property that currently holds it.
            Item.CreateUndoPoint(objNewPoint, isUndoableRekursiv(Item))
        Next
        Return objNewPoint
    End Function

    Public Function undoToPoint(ByVal UndoPoint As IUndoableObject.IUndoPoint) As IUndoableObject.IUndoPoint
        Debug_WriteLine(String.Format("undoToPoint: {0} {1}", UndoPoint.Guid, _objToManage.GetType().FullName.ToString()))

        ' Find UndoPoint
        Dim objToPoint As UndoPoint = getUndoPointByGuid(UndoPoint.Guid)
        If (objToPoint Is Nothing) Then
            Debug_WriteLine(String.Format("undoToPoint: UndoPoint {0} for Object {1} not found", UndoPoint.Guid, _objToManage.GetType().FullName.ToString()))
            Throw New ArgumentException("Der angegebene UndoPoint ist ungültig")
        End If

        ' Validate UndoPoint
        If isUndoPointValid(objToPoint) = False Then
            Throw New ArgumentException("Das Zurücksetzen auf den angegebenen UndoPoint ist nicht möglich")
        End If

        ' find and remove all undo points until UndoPoint is found
        Do Until _objUndoStack.Peek() Is objToPoint
            ' Newer points above the target are discarded. The target is known to be on the stack,
            ' so Peek never hits an empty stack.
            _objUndoStack.Pop()
        Loop
        ' The target itself is removed too, so each point can be undone only once.
        _objUndoStack.Pop()

        ' set this object to UndoPoint.Data
        setFromSnapshotData(objToPoint.Data)

        ' iterate thru all IUndoable-Properties and ChildLists
        If objToPoint.Rekursiv = True Then
            ' Only children that are both reachable now and recorded at creation are undone, so a
            ' child added after the point is left untouched.
            For Each objUndo In getAllIUndoableObjectsFromAllProperties()
                If objToPoint.UndoableObjects.Contains(objUndo) Then
                    objUndo.UndoToPoint(objToPoint)
                End If
            Next
        End If
        Return objToPoint
    End Function

    ''' <summary>
    ''' Same stack trimming as undoToPoint, but property values are not restored. The point is only
    ''' dropped here and in recorded children.
    ''' </summary>
    Public Function clearUndoToPoint(ByVal UndoPoint As IUndoableObject.IUndoPoint) As IUndoableObject.IUndoPoint
        Debug_WriteLine(String.Format("clearUndoToPoint: {0} {1}  ({2} UndoPoint(s) available)", UndoPoint.Guid, _objToManage.GetType().FullName.ToString(), _objUndoStack.Count))

        ' Find UndoPoint
        Dim objToPoint As UndoPoint = getUndoPointByGuid(UndoPoint.Guid)
        If (objToPoint Is Nothing) Then
            Debug_WriteLine(String.Format("clearUndoToPoint: UndoPoint {0} for Object {1} not found", UndoPoint.Guid, _objToManage.GetType().FullName.ToString()))
            Throw New ArgumentException("Der angegebene UndoPoint ist ungültig")
        End If
        ' find and remove all undo points until UndoPoint is found
        Do Until _objUndoStack.Peek() Is objToPoint
            _objUndoStack.Pop()
        Loop

        ' Remove last point (this)
        _objUndoStack.Pop()

        ' iterate thru all IUndoable-Properties
        If objToPoint.Rekursiv = True Then
            For Each objUndo In getAllIUndoableObjectsFromAllProperties()
                If objToPoint.UndoableObjects.Contains(objUndo) Then
                    objUndo.ClearUndoToPoint(objToPoint)
                End If
            Next
        End If
        Return objToPoint
    End Function

    Public Sub clearUndoPoints()
        Debug_WriteLine(String.Format("clearUndoPoints: {0}", _objToManage.GetType().FullName.ToString()))
        ' Returns early without cascading when this stack is already empty.
        If _objUndoStack.Count = 0 Then Return
        Do While _objUndoStack.Count > 0
            _objUndoStack.Pop()
            Debug_WriteLine(String.Format("UndoStack.Pop {0}", _objToManage.GetType().FullName.ToString()))
        Loop

        ' Cascades to every current child, whether or not it was recorded in any point.
        For Each objUndo In getAllIUndoableObjectsFromAllProperties()
            objUndo.ClearUndoPoints()
        Next
    End Sub

    Public Function getPreviousPoint() As IUndoableObject.IUndoPoint
        If _objUndoStack.Count = 0 Then Throw New InvalidOperationException("Kein UndoPoint verfügbar")
        ' Returns the newest point without removing it.
        Dim objPoint As UndoPoint = getUndoPointByGuid(_objUndoStack.Peek().Guid)
        If objPoint Is Nothing Then
            Debug_WriteLine(String.Format("getPreviousPoint: UndoPoint {0} for Object {1} not found", _objUndoStack.Peek().Guid, _objToManage.GetType().FullName.ToString()))
            Throw New ArgumentException("Der angegebene UndoPoint ist ungültig")
        End If
        Return objPoint
    End Function

    Public Function clearUndoToPreviousPoint() As IUndoableObject.IUndoPoint
        Debug_WriteLine(String.Format("clearUndoToPreviousPoint: {0}", _objToManage.GetType().FullName.ToString()))
        If _objUndoStack.Count = 0 Then Throw New InvalidOperationException("Kein UndoPoint verfügbar")
        ' Drops only the newest point, and any values changed since it stay as they are.
        Return clearUndoToPoint(_objUndoStack.Peek())
    End Function

    Public Function findHandledInstances() As ReadOnlyCollection(Of IUndoableObject)
        Return New ReadOnlyCollection(Of IUndoableObject)(getAllIUndoableObjectsFromAllProperties())
    End Function

    Public Function findUndoPoints() As ReadOnlyCollection(Of IUndoableObject.IUndoPoint)
        ' Stack.ToArray yields newest first.
        Return New ReadOnlyCollection(Of IUndoableObject.IUndoPoint)(_objUndoStack.ToArray())
    End Function

    ''' <summary>
    ''' Appends to the caller's list each read-write property whose current value differs from the
    ''' snapshot, tagged with PropertyPath, then recurses into recorded children.
    ''' </summary>
    Public Function addChangedValues(ByVal UndoPoint As IUndoableObject.IUndoPoint, ByVal ChangedValues As List(Of IChangedValue), ByVal PropertyPath As String) As IUndoableObject.IUndoPoint
        Dim objPoint As UndoPoint = getUndoPointByGuid(UndoPoint.Guid)
        If objPoint Is Nothing Then
            Throw New ArgumentException("Der angegebene UndoPoint ist ungültig")
        End If

        ' get ChangedValues from objPoint.Data
        ChangedValues.AddRange(GetChangedValuesFromSnapshotData(objPoint.Data, PropertyPath))

        ' iterate thru all IUndoable-rekursiv-Properties
        If objPoint.Rekursiv = True Then
            For Each objProps In GetUndoableHelperFromProperties().Where(Function(h) objPoint.UndoableObjects.Contains(h.Undoable))
                ' Each child's path is extended with the property name through
                ' ChangedValue.Combine, so nested changes carry their full path.
                objProps.Undoable.AddChangedValues(objPoint, ChangedValues, ChangedValue.Combine(PropertyPath, objProps.PropertyName))
            Next
        End If

        Return objPoint
    End Function

End Class
