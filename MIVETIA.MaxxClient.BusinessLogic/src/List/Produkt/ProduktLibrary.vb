' Wraps a hidden SharePoint product list in which each item links an optional worxx product id and
' an optional fakt article id, both stored as unique, indexed integer fields. Instances come only
' from CreateProduktLibraryAsync, which creates the CustomList from ProduktListDefinition. Lookups
' share the list's single ListQuery and its Items, so each search clears the custom field
' parameters before adding its own. GetOrCreateListItemAsync chains the lookup with
' AddListItemAsync. UpdateOrDeleteListItemAsync removes one id from an item and deletes the item
' once neither id is left.
Imports Microsoft.SharePoint.Client
Imports MIVETIA.MaxxClient.Query
Imports MIVETIA.MaxxClient.DataContracts

Namespace List.Produkt


  Public Class ProduktLibrary

    ''' <summary>
    ''' Private, so the wrapped list is always supplied by CreateProduktLibraryAsync.
    ''' </summary>
    Private Sub New(produktList As CustomList)
      _ProduktList = produktList
    End Sub

    Private ReadOnly Property ProduktList As CustomList

    Public Shared Async Function CreateProduktLibraryAsync(client As ClientContext) As Task(Of ProduktLibrary)
      Dim _projektList = Await CustomList.CreateCustomListAsync(New ProduktListDefinition(client))
      Return New ProduktLibrary(_projektList)

    End Function


    ''' <summary>
    ''' Sets only the ids that have values, then writes the new item with a single
    ''' ExecuteUpdateAsync before returning it.
    ''' </summary>
    Public Async Function AddListItemAsync(produktInfo As ProduktInfo) As Task(Of CustomListItem)
      Dim item As CustomListItem = ProduktList.AddItem(produktInfo.Title)

      'Bei Create immer alle nicht nullable Felder (siehe auch Felder, die beim Create auf required gesetzt sind)
      If produktInfo.WorxxProduktId IsNot Nothing Then item.SetValue("worxxProduktId", produktInfo.WorxxProduktId.Value)
      If produktInfo.FaktArtikelId IsNot Nothing Then item.SetValue("faktArtikelId", produktInfo.FaktArtikelId.Value)

      Await item.ExecuteUpdateAsync()
      Return item

    End Function

    ''' <summary>
    ''' Compares the title and each non-null id with the item and sets only the values that differ,
    ''' so nothing is written when all of them match. A null id in produktInfo leaves the stored
    ''' value as it is; it does not clear it.
    ''' </summary>
    Public Async Function UpdateListItemAsync(item As CustomListItem, produktInfo As ProduktInfo) As Task

      Dim hasChanges As Boolean = False

      If Not item.Title.Equals(produktInfo.Title) Then
        item.Title = produktInfo.Title
        hasChanges = True
      End If

      If produktInfo.WorxxProduktId IsNot Nothing Then

        If produktInfo.WorxxProduktId.Value <> item.GetValue(Of Integer)("worxxProduktId") Then
          item.SetValue("worxxProduktId", produktInfo.WorxxProduktId.Value)
          hasChanges = True
        End If

      End If

      If produktInfo.FaktArtikelId IsNot Nothing Then
        If produktInfo.FaktArtikelId.Value <> item.GetValue(Of Integer)("faktArtikelId") Then
          item.SetValue("faktArtikelId", produktInfo.FaktArtikelId.Value)
          hasChanges = True
        End If

      End If

      ' Skipping the update avoids a server round trip when nothing differs.
      If hasChanges Then
        Await item.ExecuteUpdateAsync()
      End If

    End Function


    ''' <summary>
    ''' Filters on the item ID taken from referenceValue.InternalId and returns Nothing when no item
    ''' matches; otherwise the title and both nullable ids are copied into a new ProduktInfo.
    ''' </summary>
    Public Async Function GetProduktInfoAsync(referenceValue As ReferenceValue) As Task(Of ProduktInfo)

      Dim item As CustomListItem
      ProduktList.ListQuery.ClearCustomFieldParameter()
      ProduktList.ListQuery.AddCustomFieldParameter(New QueryParameter("ID", True) With {.Value = referenceValue.InternalId})
      Await ProduktList.ListQuery.ExecuteQueryAsync()

      If ProduktList.Items.Count = 0 Then
        Return Nothing
      End If

      ' Items is non-empty here, so SingleOrDefault yields the one match rather than Nothing.
      item = ProduktList.Items.SingleOrDefault
      Return New ProduktInfo With {
        .Title = item.Title,
        .WorxxProduktId = item.GetValue(Of Integer?)("worxxProduktId"),
        .FaktArtikelId = item.GetValue(Of Integer?)("faktArtikelId")
      }


    End Function

    ''' <summary>
    ''' Searches by worxx id first and falls back to the fakt article id only when that search was
    ''' skipped or found nothing. For example, with worxx 5 unmatched and fakt 12, a second query
    ''' runs with only faktArtikelId = 12.
    ''' </summary>
    Public Async Function GetListItemAsync(worxxProduktId As Integer?, faktArtikelId As Integer?) As Task(Of CustomListItem)

      If (worxxProduktId Is Nothing And faktArtikelId Is Nothing) Then Throw New ArgumentException("Invalid parameter worxxProduktId and faktArtikelId.")

      ProduktList.ListQuery.ClearCustomFieldParameter()
      ' Clearing the items keeps the Count check below from seeing results of an earlier query
      ' when no worxx id is given.
      ProduktList.ClearItems()

      If worxxProduktId IsNot Nothing Then
        Dim worxxProduktIdQueryParam As New QueryParameter(ProduktList.ListDefinition.GetFieldDefinitionByTitle("worxxProduktId"))
        worxxProduktIdQueryParam.Value = worxxProduktId.Value
        ProduktList.ListQuery.AddCustomFieldParameter(worxxProduktIdQueryParam)
        Await ProduktList.ListQuery.ExecuteQueryAsync()
      End If


      If faktArtikelId IsNot Nothing And ProduktList.Items.Count = 0 Then
        ' Drops the worxx parameter so the second query filters on the fakt article id alone.
        ProduktList.ListQuery.ClearCustomFieldParameter()
        Dim faktArtikelIdQueryParam As New QueryParameter(ProduktList.ListDefinition.GetFieldDefinitionByTitle("faktArtikelId"))
        faktArtikelIdQueryParam.Value = faktArtikelId.Value
        ProduktList.ListQuery.AddCustomFieldParameter(faktArtikelIdQueryParam)
        Await ProduktList.ListQuery.ExecuteQueryAsync()
      End If

      ' The first match is returned, or Nothing if neither query found an item.
      If ProduktList.Items.Count > 0 Then Return ProduktList.Items.First() Else Return Nothing

    End Function

    Public Async Function GetOrCreateListItemAsync(produktInfo As ProduktInfo) As Task(Of CustomListItem)

      Dim item = Await GetListItemAsync(produktInfo.WorxxProduktId, produktInfo.FaktArtikelId)

      If item Is Nothing Then
        item = Await AddListItemAsync(produktInfo)
      End If

      Return item

    End Function

    ''' <summary>
    ''' An id is cleared only when it equals the value stored on the item. For example, with worxx 5
    ''' and fakt 12 stored, removing worxx 5 updates the item to hold fakt 12 only; a later removal
    ''' of fakt 12 deletes the item.
    ''' </summary>
    Public Async Function UpdateOrDeleteListItemAsync(item As CustomListItem, deleteWorxxProduktId As Integer?, deleteFaktArtikelId As Integer?) As Task

      Dim worxxProduktId As Integer? = item.GetValue(Of Integer?)("worxxProduktId")
      Dim faktArtikelId As Integer? = item.GetValue(Of Integer?)("faktArtikelId")

      If deleteWorxxProduktId IsNot Nothing Then
        If worxxProduktId IsNot Nothing Then
          If deleteWorxxProduktId.Value = worxxProduktId.Value Then
            worxxProduktId = Nothing
          End If
        End If
      End If

      If deleteFaktArtikelId IsNot Nothing Then
        If faktArtikelId IsNot Nothing Then
          If deleteFaktArtikelId.Value = faktArtikelId.Value Then
            faktArtikelId = Nothing
          End If
        End If
      End If

      If worxxProduktId IsNot Nothing Or faktArtikelId IsNot Nothing Then

        ' Both fields are written, so a cleared id is stored as empty.
        item.SetValue("worxxProduktId", worxxProduktId)
        item.SetValue("faktArtikelId", faktArtikelId)
        Await item.ExecuteUpdateAsync()

      Else
        'Kein worxx-Produkt und kein Fakt-Artikel vorhanden -> delete
        Await item.DeleteItemAsync()
      End If


    End Function


  End Class


  ''' <summary>
  ''' Declares the hidden "maxxProdukte" list. Both integer fields enforce unique values, so a given
  ''' worxx product id or fakt article id can sit on at most one item.
  ''' </summary>
  Public Class ProduktListDefinition
    Inherits CustomListDefinition

    Public Const ListeNameProdukte As String = "maxxProdukte"

    Public Const FieldTitleProduktId As String = "worxxProduktId"
    Public Const FieldTitleArtikelId As String = "faktArtikelId"

    Public Sub New(client As ClientContext)
      MyBase.New(client, ListeNameProdukte, False)
      Fields.Add(New FieldDefinition With {.Title = FieldTitleProduktId, .Type = FieldType.Integer, .EnforceUniqueValues = True, .Indexed = True})
      Fields.Add(New FieldDefinition With {.Title = FieldTitleArtikelId, .Type = FieldType.Integer, .EnforceUniqueValues = True, .Indexed = True})

      Hidden = True

    End Sub

  End Class


End Namespace
