' Shows the sync log in a dialog. Construction starts loading the log items from the web API into
' Items. The delete command marks the entries Deleted on the server, sets the parent list's
' sync-log count to 0 and closes the dialog. The parent DocumentListViewModel supplies the web
' client and the message service used at every step.
Imports System.Collections.ObjectModel
Imports MIVETIA.MaxxClient.DataContracts

Namespace ViewModel
  Public Class SyncLogViewModel
    Inherits ViewModelBase

    Private _DocumentListViewModel As DocumentListViewModel = Nothing

    ''' <summary>
    ''' The parent must be stored before Initialize runs, because loading reads its WebApiClient.
    ''' Initialize is an Async Sub, so the constructor returns before Items are filled.
    ''' </summary>
    Friend Sub New(listViewModel As DocumentListViewModel)
      MyBase.New()
      _DocumentListViewModel = listViewModel
      Initialize()
    End Sub

    Private ReadOnly Property DocumentListViewModel As DocumentListViewModel
      Get
        Return _DocumentListViewModel
      End Get
    End Property


    Public Property DeleteCommand As New Command(AddressOf DeleteSyncLogItemsState)
    Public Property CloseDialogCommand As New Command(AddressOf CloseDialog)

    Private _Items As New ObservableCollection(Of SyncLogItem)()
    Public ReadOnly Property Items As ObservableCollection(Of SyncLogItem)
      Get
        Return _Items
      End Get
    End Property

    Private Sub CloseDialog()
      Try
        Close(True)
      Catch ex As Exception
        DocumentListViewModel.MessageService.ShowException(ex)
      End Try

    End Sub

    Private Async Sub Initialize()
      Try
        IsBusy = True
        Dim syncLogItems = Me.Items
        syncLogItems.AddRange(Await DocumentListViewModel.WebApiClient.GetSyncLogItemsAsync)
      Catch ex As Exception
        ' A failed load closes the dialog before the error is shown.
        Close(True)
        DocumentListViewModel.MessageService.ShowException(ex)
      Finally
        IsBusy = False
      End Try
    End Sub

    Public Async Sub DeleteSyncLogItemsState()
      Try
        ' With no items there is no Id range to send, so the user is not asked and nothing is
        ' deleted.
        If Items.Count = 0 OrElse Not DocumentListViewModel.MessageService.ShowYesNoMessageBox("Durch das Löschen ist das Aufrufen des Protokolls nicht mehr möglich. Wollen Sie die Einträge wirklich löschen?") Then Return

        IsBusy = True
        ' The Ids of the first and last loaded items are sent as the bounds of the entries to
        ' mark.
        Await DocumentListViewModel.WebApiClient.UpdateSyncLogItemsStateAsync(Items.First.Id, Items.Last.Id, DataContracts.SyncLogState.Deleted)
        DocumentListViewModel.SetCountSyncLogItems(0)
        IsBusy = False
        Me.Close(False)
      Catch ex As Exception
        ' IsBusy is cleared here too, because there is no Finally.
        IsBusy = False
        DocumentListViewModel.MessageService.ShowException(ex)
      End Try
    End Sub

  End Class
End Namespace
