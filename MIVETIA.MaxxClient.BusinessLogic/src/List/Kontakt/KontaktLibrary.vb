' Wraps a SharePoint contact list built from KontaktListDefinition and converts its items to and
' from KontaktInfo, matching them by worxxKontaktId or faktAdressenId. Instances come only from
' the async factory, which builds the list before the private constructor stores it. Every lookup
' runs through the list's one ListQuery and reads its results from KontaktList.Items, so each
' query first clears the custom field parameters left by the previous one.
' GetOrCreateListItemAsync chains lookup and add, while UpdateOrDeleteListItemAsync removes ids
' and deletes an item once neither id remains.
Imports Microsoft.SharePoint.Client
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Extension
Imports MIVETIA.MaxxClient.Query
Imports System.Threading.Tasks

Namespace List.Kontakt
Public Class KontaktLibrary

    ''' <summary>
    ''' Private so that callers must go through CreateKontaktLibraryAsync, which awaits the list
    ''' before it is stored here.
    ''' </summary>
    Private Sub New(kontaktList As CustomList)
        _KontaktList = kontaktList
    End Sub

    Private ReadOnly Property KontaktList As CustomList

    Public ReadOnly Property ListId As Guid
        Get
            Return KontaktList.Id
        End Get
    End Property

    ''' <summary>
    ''' Both ids are read as nullable, so an id the item lacks stays Nothing in the result.
    ''' </summary>
    Public Shared Function ToKontaktInfo(listItem As CustomListItem) As KontaktInfo
        Return New KontaktInfo() With {
            .Title = listItem.Title,
            .WorxxKontaktId = listItem.GetValue(Of Integer?)("worxxKontaktId"),
            .FaktAdressenId = listItem.GetValue(Of Integer?)("faktAdressenId")
        }
    End Function

    Public Shared Async Function CreateKontaktLibraryAsync(client As ClientContext) As Task(Of KontaktLibrary)
        Dim kontaktList = Await CustomList.CreateCustomListAsync(New KontaktListDefinition(client))
        Return New KontaktLibrary(kontaktList)
    End Function

    ''' <summary>
    ''' Each id is set only when it has a value, so a missing id is left unset, and a single
    ''' ExecuteUpdateAsync saves the title and ids together.
    ''' </summary>
    Public Async Function AddListItemAsync(kontaktInfo As KontaktInfo) As Task(Of CustomListItem)
        Dim item = KontaktList.AddItem(kontaktInfo.Title)

        If kontaktInfo.WorxxKontaktId.HasValue Then
            item.SetValue("worxxKontaktId", kontaktInfo.WorxxKontaktId.Value)
        End If
        If kontaktInfo.FaktAdressenId.HasValue Then
            item.SetValue("faktAdressenId", kontaktInfo.FaktAdressenId.Value)
        End If
        Await item.ExecuteUpdateAsync()

        Return item
    End Function

    ''' <summary>
    ''' Only fields that differ are written, and the server update runs only when at least one
    ''' changed. An id missing from kontaktInfo leaves the item's value as it is.
    ''' </summary>
    Public Async Function UpdateListItemAsync(item As CustomListItem, kontaktInfo As KontaktInfo) As Task
        Dim updated As Boolean = False

        If Not item.Title.Equals(kontaktInfo.Title) Then
            item.Title = kontaktInfo.Title
            updated = True
        End If

        If kontaktInfo.WorxxKontaktId.HasValue Then
            If kontaktInfo.WorxxKontaktId.Value <> item.GetValue(Of Integer)("worxxKontaktId") Then
                item.SetValue("worxxKontaktId", kontaktInfo.WorxxKontaktId.Value)
                updated = True
            End If
        End If
        If kontaktInfo.FaktAdressenId.HasValue Then
            If kontaktInfo.FaktAdressenId.Value <> item.GetValue(Of Integer)("faktAdressenId") Then
                item.SetValue("faktAdressenId", kontaktInfo.FaktAdressenId.Value)
                updated = True
            End If
        End If

        If updated Then
            Await item.ExecuteUpdateAsync()
        End If
    End Function

    Public Async Function GetKontaktInfosAsync(referenceValues As IEnumerable(Of ReferenceValue)) As Task(Of IEnumerable(Of KontaktInfo))
        ' The query object is shared, so parameters from an earlier lookup would otherwise still
        ' apply.
        KontaktList.ListQuery.ClearCustomFieldParameter()

        For Each referenceValue As ReferenceValue In referenceValues
            ' Each id is added as an Or condition, so ids 3 and 7 match items whose ID is 3 or 7.
            KontaktList.ListQuery.AddCustomFieldParameter(New QueryParameter("ID", True) With {
            .Value = referenceValue.InternalId,
            .Condition = ParameterCondition.Or
            })
        Next

        Await KontaktList.ListQuery.ExecuteQueryAsync()

        ' Nothing, not an empty sequence, is returned when no item matches, so callers must check
        ' for Nothing.
        If KontaktList.Items.Count = 0 Then
            Return Nothing
        End If
        ' The LINQ projection is lazy and reads KontaktList.Items only when the result is
        ' enumerated.
        Return From item As CustomListItem In KontaktList.Items Select ToKontaktInfo(item)
    End Function

    Public Async Function GetKontaktInfoAsync(referenceValue As ReferenceValue) As Task(Of KontaktInfo)
        KontaktList.ListQuery.ClearCustomFieldParameter()
        KontaktList.ListQuery.AddCustomFieldParameter(New QueryParameter("ID", True) With {
            .Value = referenceValue.InternalId
        })
        Await KontaktList.ListQuery.ExecuteQueryAsync()

        If KontaktList.Items.Count = 0 Then
            Return Nothing
        End If

        ' Single throws if more than one item matched the id.
        Return ToKontaktInfo(KontaktList.Items.Single())
    End Function

    ''' <summary>
    ''' worxxKontaktId is tried first, and faktAdressenId only when that id was not given or found
    ''' nothing. With ids 5 and 9, an item with worxxKontaktId 5 is returned even if its
    ''' faktAdressenId differs.
    ''' </summary>
    Public Async Function GetListItemAsync(worxxKontaktId? As Integer, faktAdressenId? As Integer) As Task(Of CustomListItem)
        If Not worxxKontaktId.HasValue And Not faktAdressenId.HasValue Then
            Throw New ArgumentException("Invalid parameter worxxKontaktId and faktAdressenId.")
        End If

        KontaktList.ListQuery.ClearCustomFieldParameter()
        ' Clearing the items makes the count checks below reflect only this call when
        ' worxxKontaktId is absent.
        KontaktList.ClearItems()

        If worxxKontaktId.HasValue Then

            Dim paramKontaktId = New QueryParameter(KontaktList.ListDefinition.GetFieldDefinitionByTitle("worxxKontaktId"))
            paramKontaktId.Value = worxxKontaktId.Value
            KontaktList.ListQuery.AddCustomFieldParameter(paramKontaktId)
            Await KontaktList.ListQuery.ExecuteQueryAsync()
        End If

        If faktAdressenId.HasValue And KontaktList.Items.Count = 0 Then
            ' The worxxKontaktId parameter is removed so the second query filters by
            ' faktAdressenId alone.
            KontaktList.ListQuery.ClearCustomFieldParameter()
            Dim paramFaktAdressenId = New QueryParameter(KontaktList.ListDefinition.GetFieldDefinitionByTitle("faktAdressenId"))
            paramFaktAdressenId.Value = faktAdressenId.Value
            KontaktList.ListQuery.AddCustomFieldParameter(paramFaktAdressenId)
            Await KontaktList.ListQuery.ExecuteQueryAsync()
        End If

        If KontaktList.Items.Count > 0 Then
            ' If several items match, the first is returned.
            Return KontaktList.Items.First()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Needs at least one id in kontaktInfo, or GetListItemAsync throws. A found item is returned
    ''' unchanged, without applying kontaktInfo to it.
    ''' </summary>
    Public Async Function GetOrCreateListItemAsync(kontaktInfo As KontaktInfo) As Task(Of CustomListItem)
        Dim item = Await GetListItemAsync(kontaktInfo.WorxxKontaktId, kontaktInfo.FaktAdressenId)
        If item Is Nothing Then
            item = Await AddListItemAsync(kontaktInfo)
        End If

        Return item
    End Function

    ''' <summary>
    ''' Clears the list item's id's that equal the given id's and updates the item, or deletes it if no id remains.
    ''' </summary>
    ''' <param name="item">The kontakt list item to process.</param>
    Public Async Function UpdateOrDeleteListItemAsync(item As CustomListItem, deleteWorxxKontaktId? As Integer, deleteFaktAdressenId? As Integer) As Task
        Dim worxxKontaktId = item.GetValue(Of Integer?)("worxxKontaktId")
        Dim fakturaAdressenId = item.GetValue(Of Integer?)("faktAdressenId")

        ' An id is cleared only when it is given and equals the stored value. For an item with ids
        ' 5 and 9 and deleteWorxxKontaktId 5, only faktAdressenId 9 remains.
        If deleteWorxxKontaktId.HasValue AndAlso worxxKontaktId.HasValue AndAlso deleteWorxxKontaktId.Value = worxxKontaktId.Value Then
            worxxKontaktId = Nothing
        End If
        If deleteFaktAdressenId.HasValue AndAlso fakturaAdressenId.HasValue AndAlso deleteFaktAdressenId.Value = fakturaAdressenId.Value Then
            fakturaAdressenId = Nothing
        End If

        ' Both fields are written, so a cleared id is stored as empty. If the item had ids 5 and 9
        ' and both were given for deletion, neither remains and the item is deleted instead.
        If worxxKontaktId.HasValue Or fakturaAdressenId.HasValue Then
            item.SetValue("worxxKontaktId", worxxKontaktId)
            item.SetValue("faktAdressenId", fakturaAdressenId)
            Await item.ExecuteUpdateAsync()
        Else
            Await item.DeleteItemAsync()
        End If
    End Function
End Class
End Namespace
