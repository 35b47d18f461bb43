''' <summary>
''' What every business object offers: property change, undo points, infos, change tracking,
''' validation and edit transactions.
''' </summary>
Public Interface IObjectBase
    Inherits IBindingObjectBase, IUndoableObject, IInfosObject, IChangeTracking, IValidatableObject, IRZAEditableObject
End Interface
