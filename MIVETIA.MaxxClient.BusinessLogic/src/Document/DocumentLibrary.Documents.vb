' Swaps one contact lookup reference on a document for another. It loads only the Kontakt lookup
' column of the matching list item, edits the lookup values in memory and writes the whole array
' back in a second round trip.
Imports Microsoft.SharePoint.Client
Imports System.Threading.Tasks

Namespace Document

Partial Public Class DocumentLibrary

    Public Async Function ReplaceKontaktReferenceValueAsync(ByVal documentItem As DocumentItem, _
                                                            ByVal replaceFromKontaktItem As List.CustomListItem, _
                                                            ByVal replaceToKontaktItem As List.CustomListItem) As Task

        Dim kontaktFieldDefinition As List.FieldDefinition = Me.ListDefinition.GetFieldDefinitionByTitle("Kontakt")

        Dim item As ListItem = Me.SPList.GetItemByUniqueId(documentItem.UniqueId)

        ' Kontakt include lookup column by different name!
        Me.ListDefinition.Client.Context.Load(item, Function(i) i.Item(kontaktFieldDefinition.Name))
        Await Me.ListDefinition.Client.Context.ExecuteQueryAsync

        ' A missing or non-array field value becomes an empty list, so a document without contacts
        ' ends in the not-found exception below.
        Dim kontakte As List(Of FieldLookupValue) = If(TryCast(item.Item(kontaktFieldDefinition.Name), FieldLookupValue()), New FieldLookupValue() {}).ToList

        ' SingleOrDefault throws if the same LookupId appears twice in the field.
        Dim fromKontaktFLV As FieldLookupValue = kontakte.Where(Function(v) v.LookupId = replaceFromKontaktItem.Id).SingleOrDefault

        If fromKontaktFLV Is Nothing Then Throw New InvalidOperationException($"Kontakt '{replaceFromKontaktItem.Title}' (Id {replaceFromKontaktItem.Id}) am Dokument nicht gefunden.")

        ' Alte Referenz entfernen
        kontakte.Remove(fromKontaktFLV)

        ' Neue Referenz hinzufügen, solange nicht schon vorhanden
        If kontakte.Where(Function(v) v.LookupId = replaceToKontaktItem.Id).SingleOrDefault Is Nothing Then

            kontakte.Add(New FieldLookupValue With {.LookupId = replaceToKontaktItem.Id})

        End If

        ' Update
        item.Item(kontaktFieldDefinition.Name) = kontakte.ToArray
        ' Assigning the array replaces the whole multi-value field, and Update only queues the
        ' change that the following ExecuteQueryAsync sends.
        item.Update()

        Await Me.ListDefinition.Client.Context.ExecuteQueryAsync

    End Function


End Class

End Namespace
