' Restores and saves the layout of a list screen, meaning the preview column width and the filter
' row height, through its ListMainViewModel. When a data context arrives, the view hands the view
' model two callbacks: one reapplies the stored sizes and one writes the current sizes back into
' ClientSettings. The first restore runs right away through the dispatcher until one has
' succeeded. Size changes are forwarded to RefreshSize, and unloading clears the selected
' document.
Imports System.Windows
Imports System.Windows.Threading
Imports MIVETIA.MaxxClient.ViewModel.Document

Namespace View.Document
    Public Class ListMainView
        Inherits MaxxUserControl

        Private _vm As ListMainViewModel = Nothing
        ''' <summary>
        ''' Becomes True only after a deferred restore that found ClientSettings, so until then each
        ''' new data context starts another restore.
        ''' </summary>
        Private _init As Boolean = False

        Private Sub ListMainView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            If e.NewValue IsNot Nothing Then
                ' DirectCast throws if the new data context is anything other than a
                ' ListMainViewModel.
                _vm = DirectCast(e.NewValue, ListMainViewModel)
                _vm.InitCompleteDelegate = New ListMainViewModel.InitComplete(AddressOf InitDelegate)
                _vm.StoreViewSettingsDelegate = New ListMainViewModel.StoreViewSettings(AddressOf StoreSettingsDelegate)
                If _init = False Then
                    InitDelegate()
                End If
            End If
        End Sub

        Private Sub InitDelegate()

            ' The work is queued on the dispatcher rather than run inline, so it runs later on the
            ' UI thread and not inside the DataContextChanged handler.
            Me.Dispatcher.BeginInvoke(Sub()
                                          If _vm.ClientSettings IsNot Nothing Then
                                              If _vm.ClientSettings.VorschauWidth.HasValue Then
                                                  VorschauGrid.ColumnDefinitions(2).Width = New GridLength(_vm.ClientSettings.VorschauWidth.Value)
                                              End If
                                              If _vm.Boxx = False Then
                                                  If _vm.ClientSettings.FilterHeight.HasValue Then
                                                      MainGrid.RowDefinitions(1).Height = New GridLength(_vm.ClientSettings.FilterHeight.Value)
                                                  End If
                                              Else
                                                  ' In Boxx mode the stored filter height is not
                                                  ' applied, and the row's minimum height is dropped
                                                  ' to zero so the row can collapse.
                                                  MainGrid.RowDefinitions(1).MinHeight = 0
                                              End If

                                              _vm.RefreshSize(Me.ActualWidth, Me.ActualHeight)
                                              _init = True
                                          End If
                                      End Sub)

        End Sub

        Private Sub StoreSettingsDelegate()
            If _vm.ClientSettings IsNot Nothing Then
                _vm.ClientSettings.VorschauWidth = VorschauGrid.ColumnDefinitions(2).ActualWidth
            End If
            ' The filter height is saved only outside Boxx mode, which matches InitDelegate
            ' restoring it only in that case.
            If _vm.Boxx = False AndAlso _vm.ClientSettings IsNot Nothing Then
                _vm.ClientSettings.FilterHeight = MainGrid.RowDefinitions(1).ActualHeight
            End If
        End Sub

        Private Sub ListMainView_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
            _vm?.RefreshSize(e.NewSize.Width, e.NewSize.Height)
        End Sub

        Private Sub ListMainView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
            _vm?.RemoveSelectedDocument()
        End Sub

    End Class
End Namespace
