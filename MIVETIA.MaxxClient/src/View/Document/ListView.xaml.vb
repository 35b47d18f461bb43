' Code-behind for a document grid driven by a ListViewModel. It binds the grid settings, auto
' paging and a double-click command, and it mirrors grid selection into the view model's selected
' documents when more than one row may be selected. It also scrolls to the top before a refresh,
' selects the clicked row on right-click, and passes dropped files or Outlook items to the view
' model. View-model and grid handlers are attached on a data context change and detached on
' unload. Right-click handlers follow each row presenter as it loads and unloads.
Imports C1.WPF.DataGrid
Imports MIVETIA.MaxxClient.Document
Imports MIVETIA.MaxxClient.ViewModel
Imports MIVETIA.MaxxClient.ViewModel.Document
Imports MIVETIA.MaxxClient.Email
Imports System.Windows

Namespace View.Document
    Public Class ListView
        Inherits MaxxUserControl

        ''' <summary>
        ''' Kept so the refresh handler can be detached from the previous view model when the data
        ''' context changes or the view unloads.
        ''' </summary>
        Private _listViewModel As ListViewModel = Nothing

        Public Sub New()
            InitializeComponent()
            ' Columns come from the grid setting, further pages from the paging; a double click opens the properties.
            DataGrid.SetBinding(MaxxDataGrid.GridSettingsProperty, New System.Windows.Data.Binding("ClientSettings.GridSetting"))
            ' These bindings set no source, so they resolve against the control's DataContext, the
            ' ListViewModel.
            DataGrid.SetBinding(MaxxDataGrid.AutoPagingProperty, New System.Windows.Data.Binding("AutoPaging"))
            DataGrid.AllowDrop = True
            DataGrid.CanUserEditRows = False
            ' A left double-click anywhere on the grid runs the data context's
            ' MouseDoubleClickCommand.
            Dim doubleClick As New System.Windows.Input.MouseBinding With {.Gesture = New System.Windows.Input.MouseGesture(System.Windows.Input.MouseAction.LeftDoubleClick)}
            System.Windows.Data.BindingOperations.SetBinding(doubleClick, System.Windows.Input.InputBinding.CommandProperty, New System.Windows.Data.Binding("MouseDoubleClickCommand"))
            DataGrid.InputBindings.Add(doubleClick)
        End Sub

        Private Sub DocumentListView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

            ' Detaching from the old view model first stops it from scrolling this grid after it
            ' has been replaced.
            If _listViewModel IsNot Nothing Then
                RemoveHandler _listViewModel.BeforeAktualisierenEvent, AddressOf ScrollInto
            End If

            If e.NewValue IsNot Nothing Then
                _listViewModel = DirectCast(e.NewValue, ListViewModel)
                AddHandler _listViewModel.BeforeAktualisierenEvent, AddressOf ScrollInto
                ' Each grid handler is removed before it is added, so repeated data context
                ' changes never attach it twice. Removing a handler that was never attached has no
                ' effect.
                RemoveHandler Me.DataGrid.SelectionChanged, AddressOf DataGrid_SelectionChanged
                RemoveHandler Me.DataGrid.LoadedRowPresenter, AddressOf DataGrid_LoadedRowPresenter
                RemoveHandler Me.DataGrid.UnloadedRowPresenter, AddressOf DataGrid_UnloadedRowPresenter
                AddHandler Me.DataGrid.SelectionChanged, AddressOf DataGrid_SelectionChanged
                AddHandler Me.DataGrid.LoadedRowPresenter, AddressOf DataGrid_LoadedRowPresenter
                AddHandler Me.DataGrid.UnloadedRowPresenter, AddressOf DataGrid_UnloadedRowPresenter
            End If

        End Sub

        Private Sub DataGrid_DragEnter(sender As Object, e As DragEventArgs)
            Try
                ' A drop is offered as a copy for Explorer file lists or Outlook items. If probing
                ' the data throws, the drop is refused.
                If e.Data.GetDataPresent(DataFormats.FileDrop) OrElse OutlookDataObject.IsOutlookDataObject(e.Data) Then

                    e.Effects = DragDropEffects.Copy

                Else
                    e.Effects = DragDropEffects.None
                End If
            Catch ex As Exception

                e.Effects = DragDropEffects.None
            End Try
        End Sub

        Private Sub ListeView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
            If _listViewModel IsNot Nothing Then
                RemoveHandler _listViewModel.BeforeAktualisierenEvent, AddressOf ScrollInto
            End If
            RemoveHandler Me.DataGrid.SelectionChanged, AddressOf DataGrid_SelectionChanged
            RemoveHandler Me.DataGrid.LoadedRowPresenter, AddressOf DataGrid_LoadedRowPresenter
            RemoveHandler Me.DataGrid.UnloadedRowPresenter, AddressOf DataGrid_UnloadedRowPresenter
        End Sub

        Private Sub ScrollInto(sender As Object, e As EventArgs)
            ' The grid is scrolled only when it has rows, so an empty list skips the call to row
            ' 0, column 0.
            If Me.DataGrid.Rows.Count > 0 Then Me.DataGrid.ScrollIntoView(0, 0)
        End Sub

        Private Sub DataGrid_LoadedRowPresenter(sender As Object, e As DataGridRowEventArgs)
            ' Each row presenter gets its right-click handler when it loads and loses it when it
            ' unloads.
            AddHandler DirectCast(e.Row.Presenter, UIElement).MouseRightButtonDown _
                , AddressOf Handler_MouseRightButtonDown

        End Sub

        Private Sub DataGrid_UnloadedRowPresenter(sender As Object, e As DataGridRowEventArgs)
            RemoveHandler DirectCast(e.Row.Presenter, UIElement).MouseRightButtonDown _
            , AddressOf Handler_MouseRightButtonDown

        End Sub

        Private Sub Handler_MouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
            Dim _senderRow As DataGridRowPresenter = CType(sender, DataGridRowPresenter)
            ' With at most one row selected, a right-click moves the selection to the clicked row.
            ' With several rows selected, the existing selection is kept.
            If (Me.DataGrid.SelectedItems.Count <= 1) Then
                If _senderRow IsNot Nothing Then
                    Me.DataGrid.SelectedIndex = _senderRow.Row.Index
                End If
            End If
        End Sub

        Private Sub DataGrid_SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs)
            ' In single selection mode nothing is mirrored here. Otherwise each added row's
            ' DocumentItem is added to, and each removed row's DocumentItem removed from, the view
            ' model's selection.
            If _listViewModel.DocumentListViewModel.SelectionMode <> SelectionMode.Single Then
                If e.AddedRanges IsNot Nothing AndAlso e.AddedRanges.Count > 0 AndAlso e.AddedRanges.Rows.Count > 0 Then
                    Dim _added As DocumentItem = Nothing
                    For Each _addedRow As DataGridRow In e.AddedRanges.Rows
                        _added = CType(_addedRow.DataItem, DocumentItem)
                        _listViewModel.DocumentListViewModel.AddSelectedDocument(_added)
                    Next
                End If
                If e.RemovedRanges IsNot Nothing AndAlso e.RemovedRanges.Count > 0 AndAlso e.RemovedRanges.Rows.Count > 0 Then
                    Dim _removed As DocumentItem = Nothing
                    For Each _removedRow As DataGridRow In e.RemovedRanges.Rows
                        _removed = CType(_removedRow.DataItem, DocumentItem)
                        _listViewModel.DocumentListViewModel.RemoveSelectedDocument(_removed)
                    Next
                End If

            End If
        End Sub

        ''' <summary>
        ''' As an Async Sub, the handler has no caller to report failures to, so errors from the
        ''' awaited view model calls are caught and shown through the MessageService.
        ''' </summary>
        Private Async Sub DataGrid_DropDataGrid(sender As Object, e As DragEventArgs)
            If e.Data Is Nothing Then Return
            Try
                ' File drops are checked first, so data carrying both a file list and Outlook
                ' items is handled as files.
                If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                    ' Note that you can have more than one file.
                    Dim fileNames As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
                    Await _listViewModel.AddFilesFromDrop(fileNames)
                ElseIf OutlookDataObject.IsOutlookDataObject(e.Data) Then
                    Await _listViewModel.AddEmailItemsFromDrop(OutlookDataObject.GetEmailDataItems(e.Data))
                End If

            Catch ex As Exception
                _listViewModel.DocumentListViewModel.MessageService.ShowException(ex)

            End Try
        End Sub

    End Class

End Namespace
