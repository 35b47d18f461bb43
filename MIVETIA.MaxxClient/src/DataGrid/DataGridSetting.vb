Namespace DataGrid
''' <summary>
''' Describes one grid column, taken from a property that carries ColumnDisplayAttribute.
''' </summary>
Public Class DataGridColumnSetting
    Inherits ObjectBase

    Friend Sub New(ByVal propertyInfo As Reflection.PropertyInfo)
        Me._Name = propertyInfo.Name
        Me._BindingPath = propertyInfo.Name
        Me._ColumnDataType = propertyInfo.PropertyType
        Me._ColumnDisplayAttribute = CType(propertyInfo.GetCustomAttributes(GetType(ColumnDisplayAttribute), True).First(), ColumnDisplayAttribute)
        ' The short ColumnHeader wins over the DisplayName shown in the column chooser.
        If Not String.IsNullOrEmpty(Me._ColumnDisplayAttribute.ColumnHeader) Then
            Me._ColumnHeaderText = Me._ColumnDisplayAttribute.ColumnHeader
        Else
            Me._ColumnHeaderText = Me._ColumnDisplayAttribute.DisplayName
        End If
        If Me._ColumnDisplayAttribute.DefaultWidthType = ColumnDisplayAttribute.ColumnWidthType.Pixel AndAlso Me._ColumnDisplayAttribute.DefaultWidth > 0 Then
            Me._AcutalPixelWidth = Me._ColumnDisplayAttribute.DefaultWidth
        End If
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property BindingPath As String
    Public ReadOnly Property ColumnDataType As Type
    Public ReadOnly Property ColumnHeaderText As String
    Public ReadOnly Property ColumnDisplayAttribute As ColumnDisplayAttribute

    Public ReadOnly Property DisplayName As String
        Get
            Return Me.ColumnDisplayAttribute.DisplayName
        End Get
    End Property

    Private _AcutalPixelWidth As Double?
    Public Property AcutalPixelWidth As Double?
        Get
            Return Me._AcutalPixelWidth
        End Get
        Set(value As Double?)
            Me.SetProperty(Me._AcutalPixelWidth, value, "AcutalPixelWidth")
        End Set
    End Property

    Private _isSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return Me._isSelected
        End Get
        Set(value As Boolean)
            Me.SetProperty(Me._isSelected, value, "IsSelected")
        End Set
    End Property

    Private _isVisible As Boolean = True
    Public Property IsVisible As Boolean
        Get
            Return Me._isVisible
        End Get
        Set(value As Boolean)
            Me.SetProperty(Me._isVisible, value, "IsVisible")
        End Set
    End Property
End Class

''' <summary>
''' The columns a grid offers for a data type, in the attributes' order, with the user's selection.
''' MaxxDataGrid rebuilds its columns on RefreshGridSettingEvent.
''' </summary>
Public Class DataGridSetting
    Inherits ObjectBase

    Public Sub New(ByVal dataType As Type)
        Dim columns As New List(Of DataGridColumnSetting)
        Me.SearchAvailableColumns(dataType, columns, New List(Of Type))
        For Each column In columns.OrderBy(Function(c) c.ColumnDisplayAttribute.OrderNumber)
            Me.ColumnsCollection.Add(column)
        Next
    End Sub

    ''' <summary>
    ''' Attributes on interface members are not returned by the implementing type, so interfaces are
    ''' searched too, each once.
    ''' </summary>
    Private Sub SearchAvailableColumns(ByVal dataType As Type, ByVal columns As List(Of DataGridColumnSetting), ByVal visited As List(Of Type))
        For Each propertyInfo In dataType.GetProperties().Where(Function(p) p.GetCustomAttributes(GetType(ColumnDisplayAttribute), True).Length > 0)
            If Not columns.Any(Function(c) c.Name = propertyInfo.Name) Then columns.Add(New DataGridColumnSetting(propertyInfo))
        Next
        For Each subDataType In dataType.GetInterfaces()
            If Not visited.Contains(subDataType) Then
                visited.Add(subDataType)
                Me.SearchAvailableColumns(subDataType, columns, visited)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces the whole selection: any column whose name is not in the list is deselected.
    ''' </summary>
    Public Sub SetSelectedColumns(ByVal selectedColumnNames As IEnumerable(Of String))
        For Each column In Me.Columns
            column.IsSelected = selectedColumnNames.Contains(column.Name)
        Next
    End Sub

    ''' <summary>
    ''' The stored columns with their widths; names with no matching column are ignored.
    ''' </summary>
    Public Sub SetSelectedColumns(ByVal selectedColumns As IEnumerable(Of UserGridSetting))
        For Each column In Me.Columns
            Dim stored = selectedColumns.Where(Function(s) column.Name.Equals(s.Name)).ToList()
            column.IsSelected = stored.Count > 0
            If stored.Count > 0 Then column.AcutalPixelWidth = stored(0).AcutalPixelWidth
        Next
    End Sub

    Public Sub SetColumnVisibility(ByVal name As String, ByVal visibility As Boolean)
        Dim column = Me.Columns.FirstOrDefault(Function(c) c.Name.Equals(name))
        If column IsNot Nothing Then column.IsVisible = visibility
    End Sub

    Private ReadOnly Property ColumnsCollection As New ObjectModel.ObservableCollection(Of DataGridColumnSetting)
    Public ReadOnly Property Columns As New ObjectModel.ReadOnlyObservableCollection(Of DataGridColumnSetting)(Me.ColumnsCollection)

    Public Event RefreshGridSettingEvent As EventHandler(Of EventArgs)

    Public Sub RefreshGridSetting()
        RaiseEvent RefreshGridSettingEvent(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
