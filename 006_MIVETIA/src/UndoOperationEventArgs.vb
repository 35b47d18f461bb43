''' <summary>
''' Event data for undo operations. The constructors fix Action, an optional undo point, a
''' changed-values list and a property path. IsUndoPointAvailable collects a result from handlers.
''' </summary>
Public Class UndoOperationEventArgs
    Inherits EventArgs

    Public Enum UndoOperationAction
        CreateUndoPoint
        UndoToPoint
        ClearUndoToPoint
        ClearUndoToFirstPoint
        IsUndoPointAvailable
        GetChangedValues
        ''' <summary>
        ''' ClearUndoPoints shares value 3 with ClearUndoToFirstPoint, and RemoveChanges shares 5
        ''' with GetChangedValues, so handlers see each pair as one action.
        ''' </summary>
        ClearUndoPoints = ClearUndoToFirstPoint
        RemoveChanges = GetChangedValues
    End Enum
    Private _objAction As UndoOperationAction
    Private _objUndoPoint As IUndoableObject.IUndoPoint
    ''' <summary>
    ''' Defaults to True, which is the result when no handler objects.
    ''' </summary>
    Private _booIsUndoPointAvailable As Boolean = True
    Private _genChangedValues As List(Of IChangedValue)
    Private _strPropertyPath As String
    ''' <summary>
    ''' Passes Nothing for UndoPoint; the next overload adds Nothing for ChangedValues and
    ''' PropertyPath.
    ''' </summary>
    Public Sub New(Action As UndoOperationAction)
        Me.New(Action, Nothing)
    End Sub
    Public Sub New(Action As UndoOperationAction, UndoPoint As IUndoableObject.IUndoPoint)
        Me.New(Action, UndoPoint, Nothing, Nothing)
    End Sub
    Public Sub New(Action As UndoOperationAction, UndoPoint As IUndoableObject.IUndoPoint, ChangedValues As List(Of IChangedValue), PropertyPath As String)
        _objAction = Action
        _objUndoPoint = UndoPoint
        _genChangedValues = ChangedValues
        _strPropertyPath = PropertyPath
    End Sub
    Public ReadOnly Property Action As UndoOperationAction
        Get
            Return _objAction
        End Get
    End Property
    Public ReadOnly Property UndoPoint As IUndoableObject.IUndoPoint
        Get
            Return _objUndoPoint
        End Get
    End Property
    Public ReadOnly Property ChangedValues As List(Of IChangedValue)
        Get
            Return _genChangedValues
        End Get
    End Property
    Public ReadOnly Property PropertyPath As String
        Get
            Return _strPropertyPath
        End Get
    End Property
    Public Property IsUndoPointAvailable As Boolean
        Get
            Return _booIsUndoPointAvailable
        End Get
        Set(value As Boolean)
            ' Setting True is ignored, so once any handler sets False the result stays False: one
            ' refusal wins.
            If value = False Then _booIsUndoPointAvailable = False
        End Set
    End Property
End Class
