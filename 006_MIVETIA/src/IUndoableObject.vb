' Declares undo support. An object keeps a read-only list of undo points and can create them:
' plain, named, based on another point, or with the Rekursiv flag. It can also undo to points,
' clear them, and gather IChangedValue entries. Operations are announced through
' UndoOperationCalled, whose UndoOperationEventArgs.Action values match these methods.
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

    ''' <summary>
    ''' An undo point is identified by a Guid, stores values by string key, and lists the
    ''' IUndoableObject instances attached to it.
    ''' </summary>
    Interface IUndoPoint
        ReadOnly Property Guid As Guid
        ReadOnly Property Name As String
        ReadOnly Property Rekursiv As Boolean
        ReadOnly Property UndoableObjects As ReadOnlyCollection(Of IUndoableObject)

        Sub AddValue(Key As String, Value As Object)
        Sub AddChangedValue(Of T)(Key As String, Value As T, ChangedValues As List(Of IChangedValue), PropertyPath As String, PropertyName As String)
        Function GetValue(Of T)(Key As String) As T
        Function GetPropertyValue(Of T)(PropertyName As String) As T
    End Interface

    Event UndoOperationCalled As EventHandler(Of UndoOperationEventArgs)

End Interface
