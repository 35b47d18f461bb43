' Defines undo support. An object creates undo points, which may be named, based on another point,
' or Rekursiv. Each point stores keyed values that can be read back by key or property name. The
' object can roll back to a point, clear one point or all points, and report its changes as
' property paths with old and new values.
Imports System.Collections.ObjectModel

Public Interface IUndoableObject
    ReadOnly Property UndoPoints As ReadOnlyCollection(Of IUndoPoint)

    Function IsUndoPointAvailable(UndoPoint As IUndoPoint) As Boolean

    Function CreateUndoPoint() As IUndoPoint

    Function CreateUndoPoint(Name As String) As IUndoPoint

    Function CreateUndoPoint(UndoPoint As IUndoPoint) As IUndoPoint

    Function CreateUndoPoint(UndoPoint As IUndoPoint, Rekursiv As Boolean) As IUndoPoint

    Function GetChangedValues() As IEnumerable(Of IChangedValue)

    Sub UndoToPoint(UndoPoint As IUndoPoint)

    Sub ClearUndoToPoint(UndoPoint As IUndoPoint)

    Sub ClearUndoPoints()

    Sub AddChangedValues(UndoPoint As IUndoPoint, ChangedValues As List(Of IChangedValue), PropertyPath As String)

    Sub AddChangedValues(UndoPoint As IUndoPoint, ChangedValues As List(Of IChangedValue), PropertyPath As String, PropertyName As String)

    Event UndoOperationCalled As EventHandler(Of UndoOperationEventArgs)

    ''' <summary>
    ''' A point is identified by its Guid and lists the IUndoableObject instances it covers, so one
    ''' point can span several objects.
    ''' </summary>
    Interface IUndoPoint
        ReadOnly Property Guid As System.Guid

        ReadOnly Property Name As String

        ReadOnly Property Rekursiv As Boolean

        ReadOnly Property UndoableObjects As ReadOnlyCollection(Of IUndoableObject)

        Sub AddValue(Key As String, Value As Object)

        ''' <summary>
        ''' Stores a typed value under a key and also takes the change list, property path and name,
        ''' so the same call that records a value can report it as an IChangedValue.
        ''' </summary>
        Sub AddChangedValue(Of T)(Key As String, Value As T, ChangedValues As List(Of IChangedValue), PropertyPath As String, PropertyName As String)

        Function GetValue(Of T)(Key As String) As T

        Function GetPropertyValue(Of T)(PropertyName As String) As T
    End Interface
End Interface
