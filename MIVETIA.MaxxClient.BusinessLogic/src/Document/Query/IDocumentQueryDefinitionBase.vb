' Adds the container filter to query definitions: Folder is chosen from FolderItems, which is
' named by string in its SuchParameter, and Recursive sits beside it as a flag.
Imports System
Imports System.Collections.ObjectModel
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.Query

Namespace Document.Query
	Public Interface IDocumentQueryDefinitionBase

		Inherits IQueryDefinitionBase

		<SuchParameter("ContainerComboBox", 2, False, "Container", "FolderItems")>
		Property Folder As FolderItem

		Property Recursive As Boolean

		ReadOnly Property FolderItems As ReadOnlyObservableCollection(Of FolderItem)

	End Interface
End Namespace
