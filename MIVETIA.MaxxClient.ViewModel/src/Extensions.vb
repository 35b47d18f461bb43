' Supplies an AddRange extension for ObservableCollection, which has none built in.
Imports System.Collections.ObjectModel
Imports MIVETIA.MaxxClient.Management.DocumentType
Imports MIVETIA.MaxxClient.ViewModel

Module Extensions

#Region "Functions Public"

    <Runtime.CompilerServices.Extension>
    Public Sub AddRange(Of T)(collection As ObservableCollection(Of T), items As IEnumerable(Of T))
        For Each item In items
            ' One Add per item, so observers get a separate change notification for each.
            collection.Add(item)
        Next
    End Sub

#End Region

End Module
