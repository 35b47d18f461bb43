' Extends IEditableObject with a query for whether an edit is in progress.
Imports System.ComponentModel

Public Interface IRZAEditableObject
    Inherits IEditableObject
    Function EditInProgress() As Boolean

End Interface
