Imports System.Xml
Imports Microsoft.SharePoint.Client
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.Query

Namespace Document.Query

	''' <summary>Defines a retrieval query for folder items from a document library</summary>
	Public Class FolderQueryDefinition
		Inherits DocumentQueryDefinitionBase

		''' <summary>Creates a new folder query definition</summary>
		Public Sub New(documentLibrary As DocumentLibrary)
			MyBase.New(documentLibrary)

			Recursive = False
		End Sub

		''' <summary>Builds and returns the list of query parameters for this query</summary>
		Protected Overrides Function GetQueryParameters() As System.Collections.Generic.List(Of QueryParameter)
			' The base parameters are kept and a filter on FSObjType equal to 1 is added, so only
			' folder items are returned.
			Return New List(Of QueryParameter)(MyBase.GetQueryParameters) From {
				New QueryParameter("FSObjType", True) With {
					.Operator = QueryOperator.Equal,
					.Value = 1
				}
			}
		End Function

		''' <summary>Gets the scope attribute for the query element</summary>
		Protected Overrides Function GetScopeAttribute(document As XmlDocument) As XmlAttribute
			Dim scopeAttribute As XmlAttribute = document.CreateAttribute("Scope")
			' RecursiveAll returns folders at every level below the root, while DefaultValue
			' returns only the immediate level.
			If Recursive Then
				scopeAttribute.Value = "RecursiveAll"
			Else
				scopeAttribute.Value = "DefaultValue"
			End If

			Return scopeAttribute
		End Function

		''' <summary>Gets all of the view fields to return in this query</summary>
		''' <param name="includeCustomFields">Whether or not to include all of the defined custom fields for this list</param>
		Protected Overrides Function GetViewFieldNames(includeCustomFields As Boolean) As IEnumerable(Of String)
			' FolderChildCount is added so each returned folder carries its child count.
			Return New List(Of String)(MyBase.GetViewFieldNames(includeCustomFields)) From {"FolderChildCount"}
		End Function

		''' <summary>Performs the list query and returns all child folder items</summary>
		Public Async Function GetFolderItemsAsync() As Task(Of IEnumerable(Of FolderItem))
			Dim items As ListItemCollection = Await GetListItemCollectionAsync()
			' Results are sorted by name and materialized into an array, so the query is not
			' evaluated again on enumeration.
			Return items.Select(Function(d) FolderItem.FromSPListItem(d, List.RootFolderServerRelativeUrl, CType(ListDefinition, DocumentLibraryDefinition))).OrderBy(Function(f) f.Name).ToArray()
		End Function

	End Class

	Public Class StateChoiceItem
		Inherits ObjectBase


		Friend Sub New(value As String)
			_Value = value
		End Sub


		Private _Value As String
		Public ReadOnly Property Value As String
			Get
				Return _Value
			End Get
		End Property

		''' <summary>
		''' Returns Value so the entry shows its text wherever it is displayed for selection.
		''' </summary>
		Public Overrides Function ToString() As String
			Return Value
		End Function

	End Class


End Namespace
