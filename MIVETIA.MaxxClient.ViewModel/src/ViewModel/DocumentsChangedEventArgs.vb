' Carries the action and the affected document items for a documents-changed notification; both
' values are fixed at construction and exposed read-only.
Imports MIVETIA.MaxxClient.Document

Namespace ViewModel
	Public Class DocumentsChangedEventArgs
		Inherits EventArgs

		Private _DocumentItems As IEnumerable(Of DocumentItem)
		Private _Action As DocumentsChangedAction

		''' <summary>
		''' Wraps a single document in a one-element array so both constructors store a sequence.
		''' </summary>
		Public Sub New(ByVal action As DocumentsChangedAction, ByVal document As DocumentItem)
			Me.New(action, New DocumentItem() {document})
		End Sub

		Public Sub New(ByVal action As DocumentsChangedAction, ByVal documents As IEnumerable(Of DocumentItem))
			_Action = action
			_DocumentItems = documents
		End Sub

		Public ReadOnly Property DocumentItems As IEnumerable(Of DocumentItem)
			Get
				Return _DocumentItems
			End Get
		End Property

		Public ReadOnly Property Action As DocumentsChangedAction
			Get
				Return _Action
			End Get
		End Property
	End Class
End Namespace
