' Clears list data for a program key before fresh data arrives, reporting progress through
' StateChanged. CleanupAsync runs a fixed order of steps for each program: some lists are emptied
' outright, and others are cleaned of one program's references. A cleanup first deletes items that
' reference only the own program, then blanks the own reference on the items that remain. Every
' step works in query-then-act batches until a query returns nothing, and each batch loop throws a
' TimeoutException once it has run past 60 seconds.
Imports System.Threading.Tasks
Imports System.Threading
Imports MIVETIA.MaxxClient.Query
Imports MIVETIA.MaxxClient.DataContracts

Namespace List
Public NotInheritable Class CleanupTool
    Private _ClientContext As ClientContext = Nothing
    Public Sub New(client As ClientContext)
        _ClientContext = client
    End Sub

    Private ReadOnly Property ClientContext As ClientContext
        Get
            Return _ClientContext
        End Get
    End Property
    ''' <summary>
    ''' Raised synchronously before each step and after each batch, so a handler that throws stops
    ''' the cleanup.
    ''' </summary>
    Public Event StateChanged(ByVal sender As Object, ByVal e As CleanupStateEventArgs)
    Private Sub RaiseStateChanged(message As String)
        RaiseEvent StateChanged(Me, New CleanupStateEventArgs(message))
    End Sub
    Private Function GetStateMessageText(titleBusyText As String) As String
        ' For "Kontakte" this yields "Kontakte werden bearbeitet."; the batch messages append a
        ' running count to it.
        Return String.Format("{0} werden bearbeitet.", titleBusyText)
    End Function
    ''' <summary>
    ''' Überprüft die Ausführungszeit und löst eine TimeoutException aus, falls die Operation zu viel Zeit benötigt
    ''' </summary>
    ''' <param name="startTime">Startzeit der Operation</param>
    Private Sub CheckTimeout(startTime As Date)
        ' Elapsed time is measured from the loop's start, so the limit covers the whole loop: a
        ' loop started 61 seconds ago throws on its next check even if every batch was quick.
        If Now.Subtract(startTime).TotalMilliseconds > 60000 Then
            Throw New TimeoutException("Timeout beim Löschen bzw. Aktualisieren der Daten am SharePoint.")
        End If
    End Sub

    Public Async Function CleanupAsync(program As ProgramKey) As Task
        RaiseStateChanged("Bestehende Daten werden gelöscht. Bitte warten.")
        ' Any other key does nothing beyond the first status message. For worxxServer, three lists
        ' are emptied before contacts and products are cleaned.
        Select Case program
            Case ProgramKey.maxxAuftrag
                'Adressdaten löschen
                Await Me.CleanupOldListItemsAsync("Adressen", "maxxKontakte", "faktAdressenId", "worxxKontaktId")
                Await Me.CleanupOldListItemsAsync("Artikel", "maxxProdukte", "faktArtikelId", "worxxProduktId")
            Case ProgramKey.worxxServer
                Await Me.DeleteListItemsAsync("Belegarten", "worxxBelegarten")
                Await Me.DeleteListItemsAsync("Belegkreise", "worxxBelegkreise")
                Await Me.DeleteListItemsAsync("Belege", "maxxBelege")
                ' The column pair is swapped relative to maxxAuftrag, because here the worxx
                ' reference is the own one.
                Await Me.CleanupOldListItemsAsync("Kontakte", "maxxKontakte", "worxxKontaktId", "faktAdressenId")
                Await Me.CleanupOldListItemsAsync("Produkte", "maxxProdukte", "worxxProduktId", "faktArtikelId")
        End Select


    End Function

#Region "Cleanup Alte Listeneinträge"
    Private Async Function CleanupOldListItemsAsync(titleBusyText As String, listTitle As String, ownColumnTitleReferenceValue As String, foreignColumnTitleReferenceValue As String) As Task
        RaiseStateChanged($"{Me.GetStateMessageText(titleBusyText)}")
        If Await ListBase.ListItemsExistsAsync(Me.ClientContext, listTitle, ownColumnTitleReferenceValue) Then
            Dim tempListDef As New CustomListDefinition(Me.ClientContext, listTitle, False)
            ' Both columns are read as integers, and the filters treat both 0 and empty as having
            ' no reference.
            Dim referenceToForeignTable As New FieldDefinition With {.Title = ownColumnTitleReferenceValue, .Type = FieldType.Integer}
            Dim tempOverallContact As New FieldDefinition With {.Title = foreignColumnTitleReferenceValue, .Type = FieldType.Integer}
            tempListDef.Fields.Add(referenceToForeignTable)
            tempListDef.Fields.Add(tempOverallContact)
            Dim tempList As CustomList = Await CustomList.CreateCustomListAsync(tempListDef)

            tempList.ListQuery.AddCustomFieldParameter(New QueryParameter(referenceToForeignTable) With {.Operator = QueryOperator.GreaterThan, .Value = 0})

            ' The group ORs its two tests, so the first pass deletes items whose own reference is
            ' > 0 and whose foreign reference is 0 or empty.
            Dim tempParameterGroup As New QueryParameter
            tempParameterGroup.ParameterGroup.Add(New QueryParameter(tempOverallContact) With {.Condition = ParameterCondition.Or, .Operator = QueryOperator.Equal, .Value = 0})
            tempParameterGroup.ParameterGroup.Add(New QueryParameter(tempOverallContact) With {.Condition = ParameterCondition.Or, .Operator = QueryOperator.IsNull})
            tempList.ListQuery.AddCustomFieldParameter(tempParameterGroup)
            Await Me.DeleteListItemsAsync(titleBusyText, tempList)

            ' After that deletion, items with an own reference are the ones the other program also
            ' references, so they are kept and only their own reference is cleared.
            tempList.ListQuery.ClearCustomFieldParameter()
            tempList.ListQuery.AddCustomFieldParameter(New QueryParameter(referenceToForeignTable) With {.Operator = QueryOperator.GreaterThan, .Value = 0})

            Dim totalItemCount As Integer = 0
            Dim startTime As Date = Now
            Do
                Me.CheckTimeout(startTime)
                Await tempList.ListQuery.ExecuteQueryAsync()
                If tempList.Items.Count = 0 Then
                    Exit Do
                End If
                totalItemCount += tempList.Items.Count
                For Each tempItem In tempList.Items
                    ' Clearing the value makes the item fail the > 0 filter after the update; this
                    ' is what lets a later query return nothing and end the loop.
                    tempItem.SetValue(Of Integer?)(referenceToForeignTable, Nothing)
                Next
                Await tempList.UpdateItemsAsync()
                RaiseStateChanged($"{Me.GetStateMessageText(titleBusyText)} {totalItemCount} Elemente wurden aktualisiert.")
            Loop
        End If
    End Function
#End Region
#Region "Delete Alle Listeneinträge"
    Private Async Function DeleteListItemsAsync(titleBusyText As String, listTitle As String) As Task
        RaiseStateChanged($"{Me.GetStateMessageText(titleBusyText)}")
        If Await ListBase.ListItemsExistsAsync(Me.ClientContext, listTitle) Then
            Dim tempList As CustomList = Await CustomList.CreateCustomListAsync(New CustomListDefinition(Me.ClientContext, listTitle, False))
            Await Me.DeleteListItemsAsync(titleBusyText, tempList)
        End If
    End Function

    Private Async Function DeleteListItemsAsync(titleBusyText As String, list As CustomList) As Task
        ' For 120 items, the loop's running count reads 50, 100 and 120, and then an empty query
        ' ends the loop.
        list.ListQuery.SetRowLimit(50)
        Dim totalItemCount As Integer = 0
        Dim startTime As Date = Now
        Do
            Me.CheckTimeout(startTime)
            Await list.ListQuery.ExecuteQueryAsync()
            If list.Items.Count = 0 Then
                Exit Do
            End If
            totalItemCount += list.Items.Count
            ' The loop relies on the removed items no longer showing up in the next query.
            Await list.RemoveAllItemsAsync()
            RaiseStateChanged($"{Me.GetStateMessageText(titleBusyText)} {totalItemCount} Elemente wurden gelöscht.")
        Loop
    End Function
#End Region
End Class
End Namespace
