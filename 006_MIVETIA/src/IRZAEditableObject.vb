' Adds EditInProgress to the BeginEdit, EndEdit and CancelEdit contract of IEditableObject.
Imports System.ComponentModel

Public Interface IRZAEditableObject
    Inherits IEditableObject

    Function EditInProgress() As Boolean
End Interface
