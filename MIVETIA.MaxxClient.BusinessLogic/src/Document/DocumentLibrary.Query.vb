' Fills the library's document collection from its DocumentQuery. A full query clears the
' collection and refills it, while a next-page request appends to it and does nothing once the
' query reports no further pages.
Imports System.Threading.Tasks
Namespace Document
Partial Public Class DocumentLibrary

    Public Async Function ExecuteQueryAsync() As Task
        Await ExecuteQueryAsync(Query.DocumentQueryDefinition.QueryType.Default)
    End Function

    Public Async Function ExecuteQueryAsync(ByVal queryType As Query.DocumentQueryDefinition.QueryType) As Task

        Me.ClearDocumentItems()

        For Each di In Await Me.DocumentQuery.GetItemsAsync(queryType)

            Me.DocumentItemsCollection.Add(di)

        Next

    End Function

    Public Async Function ExecuteQueryNextPageAsync() As Task

        If Not Me.DocumentQuery.HasMorePages Then Return

        For Each di In Await Me.DocumentQuery.GetItemsNextPageAsync

            Me.DocumentItemsCollection.Add(di)

        Next

    End Function

End Class
End Namespace
