' Base document-row contract that adds the Folder column to the list item fields.
Imports System

Namespace Document
	Public Interface IDocumentItemBase

		Inherits List.IListItemBase

		<ColumnDisplay(1, "Container")>
		ReadOnly Property Folder As String

	End Interface
End Namespace
