' Stand-in for ComponentOne C1.WPF.4's data grid (namespace C1.WPF.DataGrid): a control that shows the
' standard WPF DataGrid and offers the grid members, columns, rows and events the MaxxClient screens use.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Media
Imports WpfGrid = System.Windows.Controls

Namespace DataGrid

    Public Enum DataGridUnitType
        Auto
        Pixel
        Star
    End Enum

    Public Enum DataGridRowType
        Item
        NewRow
    End Enum

    Public Structure DataGridLength
        Public Sub New(value As Double)
            Me.New(value, DataGridUnitType.Pixel)
        End Sub

        Public Sub New(value As Double, type As DataGridUnitType)
            Me.Value = value
            Me.Type = type
        End Sub

        Public ReadOnly Property Value As Double
        Public ReadOnly Property Type As DataGridUnitType
    End Structure

    ''' <summary>A grid column; wraps the WPF column that the grid shows.</summary>
    Public MustInherit Class DataGridColumn
        Protected Sub New(column As WpfGrid.DataGridColumn)
            Me.Column = column
        End Sub

        Friend ReadOnly Property Column As WpfGrid.DataGridColumn

        Public Property Header As Object
            Get
                Return Column.Header
            End Get
            Set(value As Object)
                Column.Header = value
            End Set
        End Property

        ''' <summary>
        ''' VerticalAlignment is only stored, and nothing applies it to the cells, while
        ''' ComponentOne's column aligns its cell contents by it.
        ''' </summary>
        Public Property VerticalAlignment As VerticalAlignment = VerticalAlignment.Stretch

        Public Property Width As DataGridLength
            Get
                Dim w = Column.Width
                Return New DataGridLength(w.Value, If(w.IsStar, DataGridUnitType.Star, If(w.IsAuto, DataGridUnitType.Auto, DataGridUnitType.Pixel)))
            End Get
            Set(value As DataGridLength)
                Column.Width = New WpfGrid.DataGridLength(value.Value, If(value.Type = DataGridUnitType.Star, WpfGrid.DataGridLengthUnitType.Star,
                                                              If(value.Type = DataGridUnitType.Auto, WpfGrid.DataGridLengthUnitType.Auto, WpfGrid.DataGridLengthUnitType.Pixel)))
            End Set
        End Property

        Public ReadOnly Property ActualWidth As Double
            Get
                Return Column.ActualWidth
            End Get
        End Property

        ''' <summary>The header as text.</summary>
        Public Function GetColumnText() As String
            Return If(Header Is Nothing, Nothing, Header.ToString())
        End Function
    End Class

    Public MustInherit Class DataGridBoundColumn
        Inherits DataGridColumn

        Protected Sub New(column As WpfGrid.DataGridBoundColumn)
            MyBase.New(column)
        End Sub

        Public Property Binding As BindingBase
            Get
                Return CType(Column, WpfGrid.DataGridBoundColumn).Binding
            End Get
            Set(value As BindingBase)
                CType(Column, WpfGrid.DataGridBoundColumn).Binding = value
            End Set
        End Property
    End Class

    ''' <summary>A text column; it edits in a C1TextBoxBase.</summary>
    Public Class DataGridTextColumn
        Inherits DataGridBoundColumn

        Public Sub New()
            MyBase.New(New TextColumn())
        End Sub

        Private Class TextColumn
            Inherits WpfGrid.DataGridTextColumn

            Protected Overrides Function GenerateEditingElement(cell As WpfGrid.DataGridCell, dataItem As Object) As FrameworkElement
                Dim box As New C1TextBoxBase()
                If Binding IsNot Nothing Then BindingOperations.SetBinding(box, TextBox.TextProperty, Binding)
                Return box
            End Function
        End Class
    End Class

    ''' <summary>A date column shown as text in its binding's format.</summary>
    Public Class DataGridDateTimeColumn
        Inherits DataGridBoundColumn

        Public Sub New()
            ' This column is a read-only text column that cannot be edited, unlike ComponentOne's
            ' date-time column, which edits its value in a date picker.
            MyBase.New(New WpfGrid.DataGridTextColumn() With {.IsReadOnly = True})
        End Sub

        Public Property HorizontalAlignment As HorizontalAlignment
            Get
                Return _horizontalAlignment
            End Get
            Set(value As HorizontalAlignment)
                _horizontalAlignment = value
                Dim style As New Style(GetType(TextBlock))
                style.Setters.Add(New Setter(TextBlock.HorizontalAlignmentProperty, value))
                CType(Column, WpfGrid.DataGridTextColumn).ElementStyle = style
            End Set
        End Property
        Private _horizontalAlignment As HorizontalAlignment
    End Class

    Public Class DataGridTemplateColumn
        Inherits DataGridColumn

        Public Sub New()
            MyBase.New(New WpfGrid.DataGridTemplateColumn())
        End Sub

        Public Property CellTemplate As DataTemplate
            Get
                Return CType(Column, WpfGrid.DataGridTemplateColumn).CellTemplate
            End Get
            Set(value As DataTemplate)
                CType(Column, WpfGrid.DataGridTemplateColumn).CellTemplate = value
            End Set
        End Property
    End Class

    ''' <summary>One row of the grid: its item, index and, while shown, its presenter.</summary>
    Public Class DataGridRow
        Friend Sub New(dataItem As Object, index As Integer, presenter As DataGridRowPresenter)
            Me.DataItem = dataItem
            Me.Index = index
            Me.Presenter = presenter
            Me.Type = If(dataItem Is CollectionView.NewItemPlaceholder, DataGridRowType.NewRow, DataGridRowType.Item)
        End Sub

        Public ReadOnly Property DataItem As Object
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Presenter As DataGridRowPresenter
        Public ReadOnly Property Type As DataGridRowType

        ''' <summary>Runs the row's validation rules.</summary>
        Public Sub Validate()
            If Presenter IsNot Nothing AndAlso Presenter.BindingGroup IsNot Nothing Then Presenter.BindingGroup.ValidateWithoutUpdate()
        End Sub
    End Class

    ''' <summary>The element that shows a row (the standard WPF row).</summary>
    Public Class DataGridRowPresenter
        Inherits WpfGrid.DataGridRow

        Public Property Row As DataGridRow
    End Class

    ''' <summary>
    ''' This cell knows only its row, with no column, value or presenter, unlike ComponentOne's
    ''' cell, which also gives those.
    ''' </summary>
    Public Class DataGridCell
        Friend Sub New(row As DataGridRow)
            Me.Row = row
        End Sub

        Public ReadOnly Property Row As DataGridRow
    End Class

    Public Class DataGridRowEventArgs
        Inherits EventArgs
        Friend Sub New(row As DataGridRow)
            Me.Row = row
        End Sub
        Public ReadOnly Property Row As DataGridRow
    End Class

    Public Class DataGridEndingEditEventArgs
        Inherits DataGridRowEventArgs
        Friend Sub New(row As DataGridRow)
            MyBase.New(row)
        End Sub
    End Class

    Public Class DataGridColumnEventArgs
        Inherits EventArgs
        Friend Sub New(column As DataGridColumn)
            Me.Column = column
        End Sub
        Public ReadOnly Property Column As DataGridColumn
    End Class

    Public Class DataGridCellEventArgs
        Inherits EventArgs
        Friend Sub New(cell As DataGridCell)
            Me.Cell = cell
        End Sub
        Public ReadOnly Property Cell As DataGridCell
    End Class

    Public Class DataGridBeganEditEventArgs
        Inherits EventArgs
        Friend Sub New(editingElement As FrameworkElement)
            Me.EditingElement = editingElement
        End Sub
        Public ReadOnly Property EditingElement As FrameworkElement
    End Class

    ''' <summary>The rows added to or removed from the selection.</summary>
    Public Class DataGridCellsRangeCollection
        Friend Sub New(rows As List(Of DataGridRow))
            Me.Rows = rows
        End Sub
        Public ReadOnly Property Rows As List(Of DataGridRow)
        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count
            End Get
        End Property
    End Class

    Public Class DataGridSelectionChangedEventArgs
        Inherits EventArgs
        Friend Sub New(addedRanges As DataGridCellsRangeCollection, removedRanges As DataGridCellsRangeCollection)
            Me.AddedRanges = addedRanges
            Me.RemovedRanges = removedRanges
        End Sub
        Public ReadOnly Property AddedRanges As DataGridCellsRangeCollection
        Public ReadOnly Property RemovedRanges As DataGridCellsRangeCollection
    End Class

    ''' <summary>
    ''' The grid: shows a standard WPF DataGrid with the columns of Columns and raises the grid's
    ''' events from the WPF grid's.
    ''' </summary>
    Public Class C1DataGrid
        Inherits ContentControl

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(C1DataGrid),
            New PropertyMetadata(Nothing, Sub(d, e) CType(d, C1DataGrid)._grid.ItemsSource = CType(e.NewValue, IEnumerable)))
        Public Shared ReadOnly CurrentCellProperty As DependencyProperty = DependencyProperty.Register("CurrentCell", GetType(DataGridCell), GetType(C1DataGrid))
        Public Shared ReadOnly SelectedItemProperty As DependencyProperty = DependencyProperty.Register("SelectedItem", GetType(Object), GetType(C1DataGrid),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) CType(d, C1DataGrid)._grid.SelectedItem = e.NewValue))
        Public Shared ReadOnly AllowDraggingProperty As DependencyProperty = DependencyProperty.Register("AllowDragging", GetType(Boolean), GetType(C1DataGrid), New PropertyMetadata(False))

        Public Event LoadedRowPresenter As EventHandler(Of DataGridRowEventArgs)
        Public Event UnloadedRowPresenter As EventHandler(Of DataGridRowEventArgs)
        Public Event CommittedNewRow As EventHandler(Of DataGridRowEventArgs)
        Public Event ColumnResized As EventHandler(Of DataGridColumnEventArgs)
        Public Event CommittedEdit As EventHandler(Of DataGridCellEventArgs)
        Public Event CancelingEdit As EventHandler(Of DataGridEndingEditEventArgs)
        Public Event BeganEdit As EventHandler(Of DataGridBeganEditEventArgs)
        Public Event SelectionChanged As EventHandler(Of DataGridSelectionChangedEventArgs)

        Private ReadOnly _grid As New InnerGrid With {.AutoGenerateColumns = False, .CanUserAddRows = False, .HeadersVisibility = DataGridHeadersVisibility.Column}

        Public Sub New()
            Content = _grid
            AddHandler Columns.CollectionChanged, Sub(s, e)
                                                      _grid.Columns.Clear()
                                                      For Each column In Columns
                                                          _grid.Columns.Add(column.Column)
                                                          Dim c = column
                                                          DependencyPropertyDescriptor.FromProperty(WpfGrid.DataGridColumn.ActualWidthProperty, GetType(WpfGrid.DataGridColumn)).
                                                              AddValueChanged(c.Column, Sub(s2, e2) RaiseEvent ColumnResized(Me, New DataGridColumnEventArgs(c)))
                                                      Next
                                                  End Sub
            AddHandler _grid.LoadingRow, Sub(s, e) RaiseEvent LoadedRowPresenter(Me, New DataGridRowEventArgs(RowOf(e.Row)))
            AddHandler _grid.UnloadingRow, Sub(s, e) RaiseEvent UnloadedRowPresenter(Me, New DataGridRowEventArgs(RowOf(e.Row)))
            AddHandler _grid.PreparingCellForEdit, Sub(s, e) RaiseEvent BeganEdit(Me, New DataGridBeganEditEventArgs(e.EditingElement))
            AddHandler _grid.CellEditEnding, Sub(s, e)
                                                 Dim row = RowOf(e.Row)
                                                 If e.EditAction = DataGridEditAction.Commit Then
                                                     Dispatcher.BeginInvoke(Sub() RaiseEvent CommittedEdit(Me, New DataGridCellEventArgs(New DataGridCell(row))))
                                                 Else
                                                     RaiseEvent CancelingEdit(Me, New DataGridEndingEditEventArgs(row))
                                                 End If
                                             End Sub
            AddHandler _grid.RowEditEnding, Sub(s, e)
                                                If e.EditAction = DataGridEditAction.Commit AndAlso e.Row.IsNewItem Then
                                                    Dim row = RowOf(e.Row)
                                                    Dispatcher.BeginInvoke(Sub() RaiseEvent CommittedNewRow(Me, New DataGridRowEventArgs(row)))
                                                End If
                                            End Sub
            AddHandler _grid.SelectionChanged, Sub(s, e)
                                                   If e.OriginalSource IsNot _grid Then Return
                                                   SelectedItem = _grid.SelectedItem
                                                   RaiseEvent SelectionChanged(Me, New DataGridSelectionChangedEventArgs(RangesOf(e.AddedItems), RangesOf(e.RemovedItems)))
                                               End Sub
            AddHandler _grid.CurrentCellChanged, Sub(s, e)
                                                     Dim item = _grid.CurrentCell.Item
                                                     Dim index = _grid.Items.IndexOf(item)
                                                     CurrentCell = If(index < 0, Nothing, New DataGridCell(RowAt(index)))
                                                 End Sub
        End Sub

        Private Class InnerGrid
            Inherits WpfGrid.DataGrid

            Protected Overrides Function GetContainerForItemOverride() As DependencyObject
                Return New DataGridRowPresenter()
            End Function

            Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
                Return TypeOf item Is DataGridRowPresenter
            End Function
        End Class

        Private Function RowAt(index As Integer) As DataGridRow
            Return New DataGridRow(_grid.Items(index), index, TryCast(_grid.ItemContainerGenerator.ContainerFromIndex(index), DataGridRowPresenter))
        End Function

        Private Function RowOf(row As WpfGrid.DataGridRow) As DataGridRow
            Dim presenter = TryCast(row, DataGridRowPresenter)
            Dim result As New DataGridRow(row.Item, row.GetIndex(), presenter)
            If presenter IsNot Nothing Then presenter.Row = result
            Return result
        End Function

        Private Function RangesOf(items As IList) As DataGridCellsRangeCollection
            Return New DataGridCellsRangeCollection(items.Cast(Of Object)().Select(Function(i) RowAt(_grid.Items.IndexOf(i))).ToList())
        End Function

        Public ReadOnly Property Columns As New ObservableCollection(Of DataGridColumn)

        ''' <summary>The rows of the items shown, in order.</summary>
        Public ReadOnly Property Rows As List(Of DataGridRow)
            Get
                ' Each read builds new DataGridRow objects through RowAt, so rows from two reads
                ' never compare equal by reference, unlike ComponentOne's grid, which keeps one
                ' row object per shown item.
                Return Enumerable.Range(0, _grid.Items.Count).Select(Function(i) RowAt(i)).ToList()
            End Get
        End Property

        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property CurrentCell As DataGridCell
            Get
                Return CType(GetValue(CurrentCellProperty), DataGridCell)
            End Get
            Set(value As DataGridCell)
                SetValue(CurrentCellProperty, value)
            End Set
        End Property

        Public Property SelectedItem As Object
            Get
                Return GetValue(SelectedItemProperty)
            End Get
            Set(value As Object)
                SetValue(SelectedItemProperty, value)
            End Set
        End Property

        Public Property AllowDragging As Boolean
            Get
                Return CBool(GetValue(AllowDraggingProperty))
            End Get
            Set(value As Boolean)
                SetValue(AllowDraggingProperty, value)
            End Set
        End Property

        Public Property CanUserEditRows As Boolean
            Get
                Return Not _grid.IsReadOnly
            End Get
            Set(value As Boolean)
                _grid.IsReadOnly = Not value
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _grid.SelectedIndex
            End Get
            Set(value As Integer)
                _grid.SelectedIndex = value
            End Set
        End Property

        Public ReadOnly Property SelectedItems As IList
            Get
                Return _grid.SelectedItems
            End Get
        End Property

        Public Sub EndNewRow(commit As Boolean)
            EndEditRow(commit)
        End Sub

        Public Sub EndEditRow(commit As Boolean)
            If commit Then _grid.CommitEdit(DataGridEditingUnit.Row, True) Else _grid.CancelEdit(DataGridEditingUnit.Row)
        End Sub

        ''' <summary>
        ''' The column argument is ignored and only the row's item is scrolled into view, while
        ''' ComponentOne's grid also scrolls to the column.
        ''' </summary>
        Public Sub ScrollIntoView(row As Integer, column As Integer)
            If row >= 0 AndAlso row < _grid.Items.Count Then _grid.ScrollIntoView(_grid.Items(row))
        End Sub

        ''' <summary>The cell at a point of the window (Nothing outside the rows).</summary>
        Public Function GetCellFromPoint(point As Point) As DataGridCell
            Dim root = TryCast(Window.GetWindow(Me), UIElement)
            If root Is Nothing Then Return Nothing
            Dim hit = TryCast(_grid.InputHitTest(root.TranslatePoint(point, _grid)), DependencyObject)
            While hit IsNot Nothing AndAlso TypeOf hit IsNot WpfGrid.DataGridCell
                hit = VisualTreeHelper.GetParent(hit)
            End While
            If hit Is Nothing Then Return Nothing
            Dim rowElement = WpfGrid.DataGridRow.GetRowContainingElement(CType(hit, FrameworkElement))
            Return If(rowElement Is Nothing, Nothing, New DataGridCell(RowOf(rowElement)))
        End Function
    End Class
End Namespace
