' Keeps a hidden list of Belegkreise in step with a set of BelegkreisInfo records; each item
' carries an OrderNumber and a Kürzel. CreateBelegkreisLibraryAsync loads the list through
' BelegkreisListDefinition, sorted by OrderNumber. UpdateBelegkreiseAsync matches items to infos
' by RefId and BelegkreisId, removes, edits or adds items, and then writes back.
Imports MIVETIA.MaxxClient.DataContracts
Namespace List.Beleg
Public Class BelegkreisLibrary
    Private ReadOnly Property BelegkreisList As CustomList = Nothing
    Public ReadOnly Property BelegkreisListDefinition As BelegkreisListDefinition = Nothing
    Public ReadOnly Property Items As Collections.ObjectModel.ReadOnlyObservableCollection(Of CustomListItem)
        Get
            Return BelegkreisList.Items
        End Get
    End Property
    Private Sub New(belegkreisList As CustomList, belegkreisListDefinition As BelegkreisListDefinition)
        Me.BelegkreisList = belegkreisList
        Me.BelegkreisListDefinition = belegkreisListDefinition
    End Sub
    ''' <summary>
    ''' Kuerzel is written into the Kürzel field, which BelegkreisListDefinition limits to 5
    ''' characters.
    ''' </summary>
    Private Sub SetPropertyValues(item As CustomListItem, belegkreisInfo As BelegkreisInfo)
        item.SetValue(Of Integer)(BelegkreisListDefinition.FieldTitleOrderNumber, belegkreisInfo.OrderNumber)
        item.SetValue(Of String)(BelegkreisListDefinition.FieldTitleKuerzel, belegkreisInfo.Kuerzel)
    End Sub
    Public Shared Async Function CreateBelegkreisLibraryAsync(belegkreisListDefinition As BelegkreisListDefinition) As Task(Of BelegkreisLibrary)
        Dim belegkreisList As CustomList = Await CustomList.CreateCustomListAsync(belegkreisListDefinition)
        Dim belegkreisLibrary = New BelegkreisLibrary(belegkreisList, belegkreisListDefinition)
        ' The ordering must be in place before the query runs, so that Items is loaded sorted by
        ' OrderNumber.
        belegkreisLibrary.BelegkreisList.ListQuery.AddOrderByElement(belegkreisListDefinition.GetFieldDefinitionByTitle(BelegkreisListDefinition.FieldTitleOrderNumber), True)
        Await belegkreisLibrary.BelegkreisList.ListQuery.ExecuteQueryAsync()
        Return belegkreisLibrary
    End Function
    Public Async Function UpdateBelegkreiseAsync(belegkreisInfos As IEnumerable(Of BelegkreisInfo)) As Task
        Dim idsInInfo = New Generic.List(Of Int32)
        Dim remoteInfosToRemove = New Generic.List(Of CustomListItem)
        ' Items lacking a RefId are skipped. The rest take title and values from the first info
        ' with the same BelegkreisId, or are queued for removal. For example, RefIds 4 and 5
        ' against info ids 5 and 6 remove item 4, update item 5 and later add 6.
        For Each item In BelegkreisList.Items
            If item.RefId.HasValue = True Then
                Dim info = belegkreisInfos.Where(Function(b) b.BelegkreisId = item.RefId.Value).FirstOrDefault
                If info Is Nothing Then
                    remoteInfosToRemove.Add(item)
                Else
                    item.Title = info.Title
                    SetPropertyValues(item, info)
                    idsInInfo.Add(item.RefId.Value)
                End If
            End If
        Next
        ' Removal is deferred so that Items is not modified during the enumeration above.
        If remoteInfosToRemove.Count > 0 Then
            For Each item In remoteInfosToRemove
                BelegkreisList.RemoveItem(item)
            Next
        End If
        ' Only infos with no matching item are added; duplicate unmatched ids each produce a new
        ' item.
        For Each info In belegkreisInfos.Where(Function(b) idsInInfo.Contains(b.BelegkreisId) = False)
            Dim item = BelegkreisList.AddItem(info.Title, info.BelegkreisId)
            SetPropertyValues(item, info)
        Next
        Await BelegkreisList.UpdateItemsAsync
    End Function
End Class
End Namespace
