' Keeps a local, observable set of CustomListItem objects for one SharePoint list and sends
' deletes and updates to the server through the client context in the list definition. Instances
' come only from CreateCustomListAsync, which runs the private constructor and then
' InitializeAsync. Items is a read-only view over ItemsCollection, so every add, remove or clear
' made here shows through it. RemoveItem only queues the server delete; RemoveAllItemsAsync and
' UpdateItemsAsync send their queued work with one ExecuteQueryAsync each.
Imports System.Collections.ObjectModel
Imports Microsoft.SharePoint.Client

Namespace List
Public Class CustomList
    Inherits ListBase

    Private Sub New(listDefinition As CustomListDefinition)
        MyBase.New(listDefinition)
        ' VB runs field initializers right after MyBase.New, so the Nothing initializer on
        ' _listQuery runs first and this assignment is the value that stays.
        _listQuery = New CustomListQueryDefinition(Me)
    End Sub

    Private _listQuery As CustomListQueryDefinition = Nothing
    Public ReadOnly Property ListQuery As CustomListQueryDefinition
        Get
            Return _listQuery
        End Get
    End Property

    Private _ItemsCollection As New ObservableCollection(Of CustomListItem)
    Friend ReadOnly Property ItemsCollection As ObservableCollection(Of CustomListItem)
        Get
            Return _ItemsCollection
        End Get
    End Property

    ''' <summary>
    ''' This initializer reads ItemsCollection, which works because _ItemsCollection is declared,
    ''' and so initialized, before this field.
    ''' </summary>
    Private _Items As ReadOnlyObservableCollection(Of CustomListItem) = New ReadOnlyObservableCollection(Of CustomListItem)(ItemsCollection)
    Public ReadOnly Property Items As ReadOnlyObservableCollection(Of CustomListItem)
        Get
            Return _Items
        End Get
    End Property

    Public Sub ClearItems()
        ItemsCollection.Clear()
    End Sub

    Public Function AddItem(title As String, refId As Integer) As CustomListItem
        Dim Item As New CustomListItem(SPList, ListDefinition) With {
            .Title = title,
            .RefId = refId
        }
        ItemsCollection.Add(Item)
        Return Item
    End Function

    Public Function AddItem(title As String) As CustomListItem
        ' The two-argument CustomListDefinition constructor sets UseReferenceId to True, so this
        ' overload only works with definitions built with useReferenceId False.
        If ListDefinition.UseReferenceId Then
            Throw New InvalidOperationException("Field 'RefId' required.")
        End If
        Dim Item As New CustomListItem(SPList, ListDefinition) With {
            .Title = title
        }
        ItemsCollection.Add(Item)
        Return Item
    End Function

    Public Sub RemoveItem(item As CustomListItem)
        ' The membership check runs before DeleteObject, so an item from another list is never
        ' queued for deletion here.
        If Not ItemsCollection.Contains(item) Then
            Throw New InvalidOperationException("Item not found.")
        End If
        ' The delete is only queued on the context and reaches the server on the next
        ' ExecuteQuery, yet the item leaves the local collection at once.
        item.SPListItem.DeleteObject()
        ItemsCollection.Remove(item)
    End Sub

    Public Shared Async Function CreateCustomListAsync(listDefinition As CustomListDefinition) As Task(Of CustomList)
        Dim list As New CustomList(listDefinition)
        Await list.InitializeAsync()
        Return list
    End Function

    Public Async Function RemoveAllItemsAsync() As Task
        ' The loop only queues deletes and does not change the collection, so enumerating it here
        ' is allowed.
        For Each Item In ItemsCollection
            Item.SPListItem.DeleteObject()
        Next
        ' If this call throws, the Clear below never runs and the local items stay in place.
        Await ListDefinition.Client.Context.ExecuteQueryAsync
        ' remove data from local collection
        ItemsCollection.Clear()
    End Function

    Public Async Function UpdateItemsAsync() As Task
        Dim context = ListDefinition.Client.Context
        ' Phase one queues every item's update and base-property load, so all items go to the
        ' server in a single round trip.
        For Each Item As CustomListItem In Items
            Item.UpdateSPListItem()
            ' load base propierties to be able to set properties which are missing in this object
            Item.LoadBaseProperties()
        Next
        Await ListDefinition.Client.Context.ExecuteQueryAsync
        ' The loaded values exist only after the awaited execute, so SetBaseProperties must run in
        ' this second pass.
        For Each Item As CustomListItem In Items
            Item.SetBaseProperties()
        Next
    End Function

End Class
End Namespace
