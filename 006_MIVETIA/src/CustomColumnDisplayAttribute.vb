''' <summary>
''' Per-grid override of column display settings. AllowMultiple lets one property carry one instance
''' per grid name; the grid name comes from the constructor and is read-only. DefaultColumn is
''' three-state, so it can stay None instead of being forced to True or False. WidthType and Width
''' have no initializer, so they start at ColumnWidthType.None and 0.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)> _
Public NotInheritable Class CustomColumnDisplayAttribute
    Inherits Attribute

    Public Enum DefaultColumnValue
        None
        [True]
        [False]
    End Enum

    Public Sub New(ByVal GridName As String)
        _strGridName = GridName
    End Sub

    Private _strGridName As String

    Public ReadOnly Property GridName() As String
        Get
            Return _strGridName
        End Get
    End Property

    Public Property DisplayName() As String = String.Empty
    Public Property ColumnHeader() As String = String.Empty
    Public Property DefaultColumn() As DefaultColumnValue = DefaultColumnValue.None
    Public Property DisableColumn() As Boolean
    Public Property OrderNumber() As Integer
    Public Property GridSettingsVisibility() As Boolean = True
    Public Property Required() As Boolean = False
    Public Property CellTemplate() As String = String.Empty
    Public Property CellEditingTemplate() As String = String.Empty
    Public Property Sonderfunktion() As Boolean
    Public Property CanUserSort() As Boolean = False
    Public Property ValueConverter() As String = String.Empty
    Public Property WidthType() As ColumnDisplayAttribute.ColumnWidthType
    Public Property Width() As Double

End Class
