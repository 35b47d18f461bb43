' Wraps a SharePoint list of Beleg items and converts between its list items and BelegInfo
' records. Instances come only from the async factory, which first creates the list from a
' BelegListDefinition. Every lookup rebuilds the list's shared ListQuery parameters and reads the
' results from the list's Items, so all calls on one instance work through that same query and
' item state. The booking year and month are stored as one six-digit integer field: they are
' packed when an item is added and unpacked in ToBelegInfo.
Imports Microsoft.SharePoint.Client
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.Query

Namespace List.Beleg
    Public Class BelegLibrary

#Region " Private Member "

        ''' <summary>
        ''' The beleg library
        ''' </summary>
        Private _BelegList As CustomList

        ''' <summary>
        ''' Do not allow default constructor.
        ''' </summary>
        Private Sub New(belegList As CustomList)
            ' Only CreateBelegLibraryAsync calls this, passing a list that has already been
            ' created.
            _BelegList = belegList
        End Sub

#End Region

#Region " Private Properties "

        ''' <summary>
        ''' Grants access to the beleg list.
        ''' </summary>
        Private ReadOnly Property BelegList As CustomList
            Get
                Return _BelegList
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Reads the id fields as nullable integers, so a missing value stays Nothing instead of
        ''' becoming zero.
        ''' </summary>
        Public Shared Function ToBelegInfo(listItem As CustomListItem) As BelegInfo

            ' The field holds year and month as yyyyMM. For example, 202403 gives year 2024 and
            ' month 3.
            Dim WorxxBuchungsJahrMonat As Integer? = listItem.GetValue(Of Integer?)("BuchungsJahrMonat")

            Dim WorxxBuchungsJahr As Integer? = Nothing
            Dim WorxxBuchungsMonat As Integer? = Nothing

            If WorxxBuchungsJahrMonat.HasValue Then

                Dim temp = WorxxBuchungsJahrMonat.Value.ToString()

                ' Only six-digit values are split. Values of any other length leave both year and
                ' month Nothing.
                If temp.Length = 6 Then

                    Dim jahr As Integer = 0
                    Dim monat As Integer = 0

                    ' And evaluates both parses, and both must succeed before the range check
                    ' runs.
                    If Integer.TryParse(temp.Substring(0, 4), jahr) And Integer.TryParse(temp.Substring(4, 2), monat) Then

                        ' A month outside 1 to 12 or a year before 1900 discards both parts, so
                        ' year and month are either both set or both Nothing.
                        If monat >= 1 And monat <= 12 And jahr >= 1900 Then
                            WorxxBuchungsJahr = jahr
                            WorxxBuchungsMonat = monat
                        End If

                    End If

                End If

            End If

            Dim data = New BelegInfo() With {
                        .Title = listItem.Title,
                        .WorxxBelegId = listItem.GetValue(Of Integer?)("worxxBelegId"),
                        .WorxxBelegkreisId = listItem.GetValue(Of Integer?)("worxxBelegkreisId"),
                        .WorxxBelegartId = listItem.GetValue(Of Integer?)("worxxBelegartId"),
                        .WorxxBuchungsJahr = WorxxBuchungsJahr,
                        .WorxxBuchungsMonat = WorxxBuchungsMonat
            }

            Return data
        End Function

        ''' <summary>
        ''' Factory method to create list.
        ''' </summary>
        Public Shared Async Function CreateBelegLibraryAsync(ByVal client As ClientContext) As Task(Of BelegLibrary)

            Dim belegList = Await CustomList.CreateCustomListAsync(New BelegListDefinition(client))

            Dim library As BelegLibrary = New BelegLibrary(belegList)

            Return library

        End Function

        ''' <summary>
        ''' All three id values must be present, because .Value throws when one of them is Nothing.
        ''' </summary>
        Public Async Function AddListItemAsync(belegInfo As BelegInfo) As Task(Of CustomListItem)

            Dim listItem As CustomListItem = BelegList.AddItem(belegInfo.Title)

            listItem.SetValue("worxxBelegId", belegInfo.WorxxBelegId.Value)
            listItem.SetValue("worxxBelegkreisId", belegInfo.WorxxBelegkreisId.Value)
            listItem.SetValue("worxxBelegartId", belegInfo.WorxxBelegartId.Value)

            If belegInfo.WorxxBuchungsJahr.HasValue AndAlso belegInfo.WorxxBuchungsMonat.HasValue Then
                ' Packs the parts back into yyyyMM. Year 2024 and month 3 become "202403" and then
                ' 202403. The month is padded to two digits so that ToBelegInfo can split it
                ' again.
                Dim tempin = String.Format("{0}{1:00}", belegInfo.WorxxBuchungsJahr.Value, belegInfo.WorxxBuchungsMonat.Value)
                listItem.SetValue("BuchungsJahrMonat", Int32.Parse(tempin))
            End If

            ' A single server update writes the title together with all the fields set above.
            Await listItem.ExecuteUpdateAsync()

            Return listItem

        End Function

        ''' <summary>
        ''' Only the title is synchronised. When it is unchanged, no update is sent.
        ''' </summary>
        Public Async Function UpdateListItemAsync(item As CustomListItem, belegInfo As BelegInfo) As Task
            If item.Title.Equals(belegInfo.Title) Then
                Exit Function
            End If

            item.Title = belegInfo.Title

            Await item.ExecuteUpdateAsync()

        End Function

        Public Async Function UpdateListItemAsync(belegInfo As BelegInfo) As Task

            ' The item is looked up by worxxBelegId. When none exists, nothing is created or
            ' updated.
            Dim item As CustomListItem = Await Me.GetListItemAsync(belegInfo.WorxxBelegId.Value)

            If item IsNot Nothing Then
                Await Me.UpdateListItemAsync(item, belegInfo)
            End If

        End Function

        ''' <summary>
        ''' The keys are worxxBelegIds and the values are new titles. All matching items are fetched
        ''' with one Or-combined query.
        ''' </summary>
        Public Async Function UpdateTitleWorxxBelegeAsync(data As Dictionary(Of Integer, String)) As Task

            Dim items = Await Me.GetListItemsAsync(data.Select(Function(d) d.Key))

            Dim temp As New List(Of CustomListItem)
            For Each item In items

                Dim worxxBelegId = item.GetValue(Of Integer?)("worxxBelegId")

                Dim value = data.Where(Function(d) d.Key = worxxBelegId).Select(Function(d) d.Value).FirstOrDefault()

                ' Empty titles and titles that are already equal are skipped, so only real changes
                ' are collected.
                If Not String.IsNullOrEmpty(value) AndAlso Not item.Title.Equals(value) Then

                    item.Title = value
                    temp.Add(item)

                End If

            Next

            If temp.Count > 0 Then

                ' The list's collection is refilled with just the changed items, so
                ' UpdateItemsAsync writes only those items in one batch.
                Me.BelegList.ClearItems()

                For Each item In temp
                    Me.BelegList.ItemsCollection.Add(item)
                Next

                Await Me.BelegList.UpdateItemsAsync()
            End If

        End Function

        Public Async Function RemoveListItemAsync(item As CustomListItem) As Task

            ' The item is removed from the cached collection before it is deleted on the server.
            If Me.BelegList.ItemsCollection.Contains(item) Then
                Me.BelegList.ItemsCollection.Remove(item)
            End If

            Await item.DeleteItemAsync()

            Return

        End Function

        Public Async Function GetListItemAsync(worxxBelegId As Integer) As Task(Of CustomListItem)

            ' Earlier parameters and items are cleared so the query filters on this id alone and
            ' no leftovers from a previous lookup remain.
            Me.BelegList.ListQuery.ClearCustomFieldParameter()
            Me.BelegList.ClearItems()

            Me.BelegList.ListQuery.AddCustomFieldParameter(New QueryParameter(Me.BelegList.ListDefinition.GetFieldDefinitionByTitle("worxxBelegId")) With {
                                                     .Value = worxxBelegId
                                                     })

            Await Me.BelegList.ListQuery.ExecuteQueryAsync()

            ' When several items share the id, the first one returned is used.
            If Me.BelegList.Items.Count > 0 Then
                Return Me.BelegList.Items.First()
            Else
                Return Nothing
            End If

        End Function

        Public Async Function GetListItemsAsync(worxxBelegIds As IEnumerable(Of Integer)) As Task(Of IEnumerable(Of CustomListItem))

            Me.BelegList.ListQuery.ClearCustomFieldParameter()
            Me.BelegList.ClearItems()

            For Each worxxBelegId In worxxBelegIds

                ' Each id adds an Or-connected parameter, so the query matches items having any of
                ' the given ids.
                Me.BelegList.ListQuery.AddCustomFieldParameter(New QueryParameter(Me.BelegList.ListDefinition.GetFieldDefinitionByTitle("worxxBelegId")) With {
                                                     .Value = worxxBelegId,
                                                     .Condition = ParameterCondition.Or
                                                     })

            Next

            Await Me.BelegList.ListQuery.ExecuteQueryAsync()

            Return Me.BelegList.Items

        End Function

        Public Async Function GetOrCreateListItemAsync(belegInfo As BelegInfo) As Task(Of CustomListItem)

            ' Looks up the item by worxxBelegId and adds a new item with the full BelegInfo only
            ' when none is found.
            Dim listItem As CustomListItem = Await Me.GetListItemAsync(belegInfo.WorxxBelegId.Value)

            If listItem Is Nothing Then
                listItem = Await Me.AddListItemAsync(belegInfo)
            End If

            Return listItem

        End Function

        Public Async Function GetBelegInfoAsync(referenceValue As ReferenceValue) As Task(Of BelegInfo)

            Me.BelegList.ListQuery.ClearCustomFieldParameter()
            ' Filters on the item's ID field, using the reference's InternalId. Only the
            ' parameters are reset here; the items are not cleared as they are in the other
            ' lookups.
            Me.BelegList.ListQuery.AddCustomFieldParameter(New QueryParameter("ID", True) With {
                                                           .Value = referenceValue.InternalId
                                                           })

            Await Me.BelegList.ListQuery.ExecuteQueryAsync()

            If Me.BelegList.Items.Count = 0 Then
                Return Nothing
            End If

            ' Single requires exactly one item to be present and throws if there are more.
            Return BelegLibrary.ToBelegInfo(Me.BelegList.Items.Single())

        End Function

#End Region

    End Class

End Namespace
