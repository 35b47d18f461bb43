' Keeps a hidden custom list named worxxBelegarten, with an integer OrderNumber field, in step
' with a set of BelegartInfo records. CreateBelegartLibraryAsync loads the list sorted by
' OrderNumber. UpdateBelegartenAsync matches the loaded items to the infos, then removes, edits or
' adds items before writing the changes back. The constructor is private, so every instance comes
' from the factory with its query already run.
Imports MIVETIA.MaxxClient.DataContracts
Namespace List.Beleg
Public Class BelegartListDefinition
    Inherits CustomListDefinition
    Public Const ListeNameBelegarten As String = "worxxBelegarten"
    ''' <summary>
    ''' This title keys the field definition, the value set on each item and the sort order, so
    ''' renaming it changes all three.
    ''' </summary>
    Public Const FieldTitleOrderNumber = "OrderNumber"

    Public Sub New(client As ClientContext)
        MyBase.New(client, ListeNameBelegarten, True)
        Fields.Add(New FieldDefinition With {.Title = FieldTitleOrderNumber, .Type = FieldType.Integer})
        MyBase.Hidden = True
    End Sub
End Class
Public Class BelegartLibrary
    Private ReadOnly Property BelegartList As CustomList = Nothing
    Public ReadOnly Property BelegartListDefinition As BelegartListDefinition = Nothing
    Public ReadOnly Property Items As Collections.ObjectModel.ReadOnlyObservableCollection(Of CustomListItem)
        Get
            Return BelegartList.Items
        End Get
    End Property
    Private Sub New(belegartList As CustomList, belegartListDefinition As BelegartListDefinition)
        Me.BelegartList = belegartList
        Me.BelegartListDefinition = belegartListDefinition
    End Sub
    Private Sub SetPropertyValues(item As CustomListItem, belegartInfo As BelegartInfo)
        item.SetValue(Of Integer)(BelegartListDefinition.FieldTitleOrderNumber, belegartInfo.OrderNumber)
    End Sub
    Public Shared Async Function CreateBelegartLibraryAsync(belegartListDefinition As BelegartListDefinition) As Task(Of BelegartLibrary)
        Dim belegartList As CustomList = Await CustomList.CreateCustomListAsync(belegartListDefinition)
        Dim belegartLibrary = New BelegartLibrary(belegartList, belegartListDefinition)
        ' The sort is added before ExecuteQueryAsync so that the loaded Items come back in
        ' OrderNumber order.
        belegartLibrary.BelegartList.ListQuery.AddOrderByElement(belegartListDefinition.GetFieldDefinitionByTitle(BelegartListDefinition.FieldTitleOrderNumber), True)
        Await belegartLibrary.BelegartList.ListQuery.ExecuteQueryAsync()
        Return belegartLibrary
    End Function
    Public Async Function UpdateBelegartenAsync(belegartInfos As IEnumerable(Of BelegartInfo)) As Task
        Dim idsInInfo = New Generic.List(Of Int32)
        Dim remoteInfosToRemove = New Generic.List(Of CustomListItem)
        ' Items without a RefId are left untouched. Each other item is matched to the first info
        ' whose BelegartId equals its RefId. For example, items with RefIds 1 and 2 and infos with
        ' ids 2 and 3 give: item 1 removed, item 2 updated, 3 added.
        For Each item In BelegartList.Items
            If item.RefId.HasValue = True Then
                Dim info = belegartInfos.Where(Function(b) b.BelegartId = item.RefId.Value).FirstOrDefault
                If info Is Nothing Then
                    remoteInfosToRemove.Add(item)
                Else
                    item.Title = info.Title
                    SetPropertyValues(item, info)
                    idsInInfo.Add(item.RefId.Value)
                End If
            End If
        Next
        ' Removal waits until after the loop so that Items is not changed while it is being
        ' enumerated.
        If remoteInfosToRemove.Count > 0 Then
            For Each item In remoteInfosToRemove
                BelegartList.RemoveItem(item)
            Next
        End If
        ' Infos whose id matched no item are added. Two such infos sharing an id both become new
        ' items, since idsInInfo is not updated here.
        For Each info In belegartInfos.Where(Function(b) idsInInfo.Contains(b.BelegartId) = False)
            Dim item = BelegartList.AddItem(info.Title, info.BelegartId)
            SetPropertyValues(item, info)
        Next
        Await BelegartList.UpdateItemsAsync
    End Function


End Class
End Namespace
