' Runs queries against one custom list and writes the results into that list's item collection.
' The constructor gives the base class a CustomFieldParameters built from the list's definition
' and keeps the list as the target. Adding or clearing parameters changes that shared parameter
' set and then raises the parameter-changed notification. ExecuteQueryAsync fetches items through
' the base class and converts each one with CustomListItem.FromSPListItem. It then either replaces
' the collection or merges the new items into it.
Imports MIVETIA.MaxxClient.ErrorHandling
Imports MIVETIA.MaxxClient.Query
Imports MIVETIA.MaxxClient.Trace
Imports System.Threading.Tasks

Namespace List
    Public Class CustomListQueryDefinition
        Inherits QueryDefinitionBase

        Friend Sub New(list As CustomList)
            MyBase.New(list, New CustomFieldParameters(list.ListDefinition))
            _CustomList = list
        End Sub

        Private ReadOnly Property CustomList As CustomList
            Get
                Return _CustomList
            End Get
        End Property
        Private _CustomList As CustomList = Nothing

        ''' <summary>
        ''' The notification follows each change so that anything watching the query sees the new
        ''' filter.
        ''' </summary>
        Public Sub ClearCustomFieldParameter()
            CustomFieldParameters.ClearCustomFieldParameter()
            RaiseQueryParameterChanged()
        End Sub

        Public Sub AddCustomFieldParameter(parameter As QueryParameter)
            CustomFieldParameters.AddCustomFieldParameter(parameter)
            RaiseQueryParameterChanged()
        End Sub

        Protected Overrides Function GetViewFieldNames(includeCustomFields As Boolean) As IEnumerable(Of String)
            ' Title and the reference id are always appended to the base field list, even when
            ' includeCustomFields is False.
            Dim viewFieldNames As New List(Of String)(MyBase.GetViewFieldNames(includeCustomFields))
            viewFieldNames.Add("Title")
            viewFieldNames.Add(ListDefinitionBase.FieldDefinitionReferenceId.Name)
            Return viewFieldNames
        End Function

        Public Async Function ExecuteQueryAsync() As Task
            ' The parameterless overload runs in replace mode, not update mode.
            Await ExecuteQueryAsync(False)
        End Function

        Public Async Function ExecuteQueryAsync(updateItems As Boolean) As Task
            Dim listItemCollection = Await GetListItemCollectionAsync()

            ' In replace mode the collection is emptied first, so it ends up holding exactly the
            ' query result.
            If Not updateItems Then
                CustomList.ClearItems()
            End If

            For Each i In listItemCollection.Select(Function(item) CustomListItem.FromSPListItem(item, CustomList.ListDefinition))
                If updateItems Then
                    ' Update-Modus
                    ' -> falls Objekt schon abgefragt wurde, ersetzen wir es
                    Dim previousSearch = CustomList.ItemsCollection _
                                          .Where(Function(ci) ci.Id = i.Id) _
                                          .SingleOrDefault
                    ' SingleOrDefault throws if two existing items share the id.
                    If previousSearch IsNot Nothing Then
                        ' If the item with Id 7 sits at index 2, the new item goes back in at
                        ' index 2, so the order is kept. Items the query did not return stay in
                        ' the collection.
                        Dim index = CustomList.ItemsCollection.IndexOf(previousSearch)
                        CustomList.ItemsCollection.Remove(previousSearch)
                        CustomList.ItemsCollection.Insert(index, i)
                    Else
                        CustomList.ItemsCollection.Add(i)
                    End If
                Else
                    CustomList.ItemsCollection.Add(i)
                End If
            Next
        End Function
    End Class
End Namespace
