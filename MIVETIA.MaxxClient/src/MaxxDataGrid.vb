' Extends C1DataGrid so that its columns are built from a DataGridSetting object instead of being
' declared by hand, and writes user column resizing back into that object. Assigning GridSettings
' subscribes to the object's refresh event and rebuilds the columns. Every later refresh rebuilds
' them again, and Dispose removes the subscription. Widths go round in a loop: AddColumn reads
' AcutalPixelWidth and ColumnResized stores it, so a rebuild keeps the widths the user set.
' Committed edits and new rows trigger row validation. Each loaded row presenter reports its index
' to an optional IAutoPaging object.
Imports System.ComponentModel
Imports System.Windows
Imports C1.WPF.DataGrid
Imports MIVETIA.MaxxClient.DataGrid
Imports System.Windows.Data
Public Class MaxxDataGrid
    Inherits C1DataGrid
    Implements IDisposable

    ''' <summary>
    ''' Guards Dispose so that the refresh handler is detached at most once.
    ''' </summary>
    Private disposedValue As Boolean

#Region "GridSetting"

    ''' <summary>
    ''' The change callback is the only place where the refresh event is subscribed. Setting the
    ''' value by binding or by code therefore both rebuild the columns.
    ''' </summary>
    Public Shared ReadOnly GridSettingsProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(GridSettings),
    GetType(DataGridSetting),
    GetType(MaxxDataGrid),
    New PropertyMetadata(New PropertyChangedCallback(AddressOf OnGridSettingsChanged)))

    Public Property GridSettings() As DataGridSetting
        Get
            Return TryCast(GetValue(GridSettingsProperty), DataGridSetting)
        End Get
        Set(ByVal value As DataGridSetting)
            SetValue(GridSettingsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Forwards the static callback to the instance. The cast works because the property is
    ''' registered on MaxxDataGrid.
    ''' </summary>
    Private Shared Sub OnGridSettingsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing = False Then
            CType(d, MaxxDataGrid).GridSettingChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Removes the handler from the old settings before attaching it to the new ones, so a replaced
    ''' settings object can no longer rebuild this grid. When the new value is Nothing, the existing
    ''' columns are left as they are, not cleared.
    ''' </summary>
    Protected Overridable Sub GridSettingChanged(e As DependencyPropertyChangedEventArgs)

        ' Set/Changing
        If Not e.OldValue Is Nothing Then
            ' Alten Event killen
            RemoveHandler CType(e.OldValue, DataGridSetting).RefreshGridSettingEvent, AddressOf RefreshGridSetting
        End If

        If Not e.NewValue Is Nothing Then
            'Refresh GridSetting Event Registrieren
            AddHandler CType(e.NewValue, DataGridSetting).RefreshGridSettingEvent, AddressOf RefreshGridSetting

            ' Grid GridSettings applyen 
            GenerateColumns(Me)
        End If

    End Sub

#Region "GenerateColumns"

    ''' <summary>
    ''' Raised by the subscribed settings object; it rebuilds every column from scratch.
    ''' </summary>
    Private Sub RefreshGridSetting(sender As Object, e As EventArgs)
        GenerateColumns(Me)
    End Sub

    ''' <summary>
    ''' Removes all columns, then adds one for each setting that is both IsSelected and IsVisible,
    ''' in the order of GridSettings.Columns. GridSettings must be non-null here. Both callers only
    ''' run while a settings object is assigned and subscribed.
    ''' </summary>
    Private Shared Sub GenerateColumns(dataGrid As MaxxDataGrid)

        ' Clear
        dataGrid.Columns.Clear()

        ' Template Ressource Lazden
        Dim objTemplateRessource As New ResourceDictionary()
        ' The template dictionary is loaded again on every rebuild. A setting's CellTemplate
        ' string is used as the key into it.
        objTemplateRessource.Source = New Uri("/MIVETIA.MaxxClient;component/Style/Template.xaml", UriKind.RelativeOrAbsolute)

        'Hinzufügen Columns
        For Each setting In dataGrid.GridSettings.Columns.Where(Function(c) c.IsSelected = True AndAlso c.IsVisible = True)

            ' A non-empty CellTemplate key always produces a template column. The data type
            ' decides the column kind only when no key is given.
            If String.IsNullOrEmpty(setting.ColumnDisplayAttribute.CellTemplate) = False Then

                Dim objTemplateColumn As New C1.WPF.DataGrid.DataGridTemplateColumn

                Dim objTemplate As DataTemplate = CType(objTemplateRessource(setting.ColumnDisplayAttribute.CellTemplate), DataTemplate)
                ' A missing key makes the dictionary indexer return Nothing. In that case no
                ' column is added for this setting at all; it does not fall back to a text column.
                If objTemplate Is Nothing = False Then

                    objTemplateColumn.CellTemplate = objTemplate
                    AddColumn(dataGrid, objTemplateColumn, setting)

                End If


            Else
                ' Select Case compares Type objects by equality. DateTime and Nullable(Of
                ' DateTime) get a date column, and every other type gets a plain text column bound
                ' to BindingPath.
                Select Case setting.ColumnDataType
                    Case GetType(DateTime), GetType(DateTime?)
                        Dim objColumn As New C1.WPF.DataGrid.DataGridDateTimeColumn
                        ' This default applies whenever DateFormat is Nothing or empty; any other
                        ' DateFormat string replaces it.
                        Dim strDateFormat As String = "dd.MM.yyyy"

                        If String.IsNullOrEmpty(setting.ColumnDisplayAttribute.DateFormat) = False Then
                            strDateFormat = setting.ColumnDisplayAttribute.DateFormat
                        End If

                        ' The binding is set through the DataGridBoundColumn base. StringFormat
                        ' applies the chosen format to the displayed value.
                        CType(objColumn, C1.WPF.DataGrid.DataGridBoundColumn).Binding = New Binding(setting.BindingPath) With {.StringFormat = strDateFormat}
                        objColumn.HorizontalAlignment = Windows.HorizontalAlignment.Left
                        AddColumn(dataGrid, objColumn, setting)
                    Case Else
                        Dim objColumn As New C1.WPF.DataGrid.DataGridTextColumn()
                        CType(objColumn, C1.WPF.DataGrid.DataGridBoundColumn).Binding = New Binding(setting.BindingPath)
                        AddColumn(dataGrid, objColumn, setting)

                End Select

            End If

        Next

    End Sub

    ''' <summary>
    ''' Shared final step for every column kind: header, top alignment, width, then append. A stored
    ''' width of 120.0 gives a fixed 120-pixel column. With no stored width the column gets a 1*
    ''' share, so all unsized columns split the remaining space equally.
    ''' </summary>
    Private Shared Sub AddColumn(dataGrid As MaxxDataGrid, column As C1.WPF.DataGrid.DataGridColumn, columnSetting As DataGridColumnSetting)
        column.Header = columnSetting.ColumnHeaderText

        column.VerticalAlignment = Windows.VerticalAlignment.Top

        If columnSetting.AcutalPixelWidth.HasValue = True Then
            column.Width = New DataGridLength(columnSetting.AcutalPixelWidth.Value)
        Else
            column.Width = New DataGridLength(1, C1.WPF.DataGrid.DataGridUnitType.Star)
        End If
        dataGrid.Columns.Add(column)
    End Sub

#End Region

#End Region

#Region "AutoPaging"

    ''' <summary>
    ''' Has no change callback; the value is read each time a row presenter loads, so it can be set
    ''' or replaced at any time.
    ''' </summary>
    Public Shared ReadOnly AutoPagingProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(AutoPaging),
        GetType(IAutoPaging),
        GetType(MaxxDataGrid),
        New PropertyMetadata((Nothing)))

    Public Property AutoPaging() As IAutoPaging
        Get
            Dim objValue As Object = GetValue(AutoPagingProperty)
            If objValue IsNot Nothing Then
                Return CType(objValue, IAutoPaging)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As IAutoPaging)
            SetValue(AutoPagingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Passes the index of each row whose presenter has just loaded. Nothing happens while
    ''' AutoPaging is unset.
    ''' </summary>
    Private Sub MaxxDataGrid_LoadedRowPresenter(sender As Object, e As DataGridRowEventArgs) Handles Me.LoadedRowPresenter
        If AutoPaging Is Nothing = False Then
            AutoPaging.ItemLoaded(e.Row.Index)
        End If
    End Sub

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' The only cleanup is detaching the refresh handler from the current GridSettings. A call with
    ''' disposing False just sets the flag.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing AndAlso GridSettings IsNot Nothing Then
                RemoveHandler GridSettings.RefreshGridSettingEvent, AddressOf RefreshGridSetting
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "ColumnResized"
    ''' <summary>
    ''' Writes a resized width back to the setting whose header text equals the column text. A star
    ''' width clears the stored width, so the column stays proportional on rebuild; otherwise the
    ''' actual pixel width is stored.
    ''' </summary>
    Private Sub MaxxDataGrid_ColumnResized(sender As Object, e As DataGridColumnEventArgs) Handles Me.ColumnResized
        ' The column text is compared with ColumnHeaderText. When several settings share that
        ' text, only the first one is updated.
        Dim strColumnInternalEditingName As String = e.Column.GetColumnText

        If strColumnInternalEditingName Is Nothing = False AndAlso Not GridSettings Is Nothing Then

            'Get affected GridSetting
            Dim objGridSetting As DataGridColumnSetting =
                (From s As DataGridColumnSetting In GridSettings.Columns
                 Where s.ColumnHeaderText.Equals(strColumnInternalEditingName)).FirstOrDefault

            ' A column with no matching setting leaves GridSettings unchanged.
            If Not objGridSetting Is Nothing Then

                If e.Column.Width.Type = DataGridUnitType.Star Then
                    objGridSetting.AcutalPixelWidth = Nothing
                Else
                    objGridSetting.AcutalPixelWidth = e.Column.ActualWidth
                End If

            End If
        End If
    End Sub

#End Region

#Region "Committed Edit"

    ''' <summary>
    ''' First validates the edited row, unless it is the new-row placeholder. If CanUserEditRows is
    ''' True, every item row is validated afterwards as well, so the cost of each commit grows with
    ''' the row count.
    ''' </summary>
    Private Sub MaxxDataGrid_CommittedEdit(sender As Object, e As DataGridCellEventArgs) Handles Me.CommittedEdit
        If Not e.Cell.Row.Type = DataGridRowType.NewRow Then
            Validate(e.Cell.Row)
        End If

        If CanUserEditRows = True Then

            For Each objRow As DataGridRow In Rows
                If objRow.Type = DataGridRowType.Item Then
                    Validate(objRow)
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Rows without a DataItem are skipped. Any exception raised by row validation is caught here
    ''' and goes no further.
    ''' </summary>
    Private Shared Sub Validate(objRow As DataGridRow)

        Try
            If objRow.DataItem Is Nothing = False Then
                objRow.Validate()
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The same loop as the one in CommittedEdit, but it runs without checking CanUserEditRows.
    ''' </summary>
    Private Shared Sub ValidateAllRows(DataGrid As MaxxDataGrid)
        For Each objRow As DataGridRow In DataGrid.Rows()
            If objRow.Type = DataGridRowType.Item Then
                Validate(objRow)
            End If
        Next
    End Sub

#End Region

#Region "CommittedNewRow"

    ''' <summary>
    ''' After a new row is committed, scrolls the last row into view at column 0 and revalidates all
    ''' item rows. An empty grid skips both steps.
    ''' </summary>
    Private Sub MIVETIADataGrid_CommittedNewRow(sender As Object, e As DataGridRowEventArgs) Handles Me.CommittedNewRow
        If Rows.Count > 0 Then
            ScrollIntoView(Rows.LastOrDefault.Index, 0)
            ValidateAllRows(Me)
        End If
    End Sub

#End Region

#Region "CancelingEdit"
    Private Sub MaxxDataGrid_CancelingEdit(sender As Object, e As DataGridEndingEditEventArgs) Handles Me.CancelingEdit

        Dim objRowType As DataGridRowType = e.Row.Type
        ' Cancelling an edit on the new-row placeholder also ends that new row without committing
        ' it. Existing rows only get the base cancel behavior.
        If objRowType = DataGridRowType.NewRow Then
            EndNewRow(False)
        End If
    End Sub

#End Region

End Class
