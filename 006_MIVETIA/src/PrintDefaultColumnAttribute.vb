''' <summary>
''' Describes how a property is printed as a column: fixed width or fill, word wrap, optional column
''' name and whether the content may contain HTML. It also has settable alignment, output format,
''' alternative binding and fixed, required and default column flags. Constructors are layered: the
''' Width/HTML overload is the root, and the others chain to it and then add ColumnName, WordWrap or
''' Fill. Only the Fill/HTML overload stands alone. The class is inheritable and allowed once per
''' property; CustomPrintDefaultColumnAttribute derives from it to add a grid name.
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public Class PrintDefaultColumnAttribute
    Inherits Attribute

    Public Sub New(ByVal Width As Integer, ByVal CanContainHTMLContent As Boolean)
        _Width = Width
        _CanContainHTMLContent = CanContainHTMLContent
    End Sub


    ''' <summary>
    ''' This overload does not chain to the Width one, so Width keeps its default of 0.
    ''' </summary>
    Public Sub New(ByVal Fill As Boolean, ByVal CanContainHTMLContent As Boolean)
        _Fill = Fill
        _CanContainHTMLContent = CanContainHTMLContent
    End Sub


    Public Sub New(ByVal Width As Integer, ByVal ColumnName As String, ByVal CanContainHTMLContent As Boolean)
        Me.New(Width, CanContainHTMLContent)
        _ColumnName = ColumnName
    End Sub

    ''' <summary>
    ''' Overload resolution decides the meaning: New(100, True, False) binds here and sets WordWrap
    ''' True, while New(100, "Name", False) binds to the ColumnName overload.
    ''' </summary>
    Public Sub New(ByVal Width As Integer, ByVal WordWrap As Boolean, ByVal CanContainHTMLContent As Boolean)
        Me.New(Width, CanContainHTMLContent)
        _WordWrap = WordWrap
    End Sub

    ''' <summary>
    ''' Chains through the WordWrap overload, then sets Fill, so Width, WordWrap, Fill and HTML are
    ''' all taken from the arguments.
    ''' </summary>
    Public Sub New(ByVal Width As Integer, ByVal WordWrap As Boolean, ByVal Fill As Boolean, ByVal CanContainHTMLContent As Boolean)
        Me.New(Width, WordWrap, CanContainHTMLContent)
        _Fill = Fill
    End Sub


    ''' <summary>
    ''' New(80, "Col", True, False, True) sets Width 80, ColumnName "Col", WordWrap True, Fill False
    ''' and CanContainHTMLContent True.
    ''' </summary>
    Public Sub New(ByVal Width As Integer, ByVal ColumnName As String, ByVal WordWrap As Boolean, ByVal Fill As Boolean, ByVal CanContainHTMLContent As Boolean)
        Me.New(Width, ColumnName, CanContainHTMLContent)
        _WordWrap = WordWrap
        _Fill = Fill
    End Sub

    Private _Width As Integer

    Private _WordWrap As Boolean = False
    Private _Fill As Boolean = False
    ''' <summary>
    ''' ColumnName stays Nothing unless a ColumnName overload is used, so readers must expect
    ''' Nothing, not an empty string.
    ''' </summary>
    Private _ColumnName As String = Nothing
    Private _CanContainHTMLContent As Boolean

    ''' <summary>
    ''' Three-state flag where None means no explicit choice. Without an access modifier, an enum
    ''' nested in a class is Public.
    ''' </summary>
    Enum DefaultColumnValue
        None
        [True]
        [False]
    End Enum


    Public ReadOnly Property Width() As Integer
        Get
            Return _Width
        End Get
    End Property

    Public ReadOnly Property WordWrap() As Boolean
        Get
            Return _WordWrap
        End Get
    End Property
    Public ReadOnly Property Fill() As Boolean
        Get
            Return _Fill
        End Get
    End Property

    Public ReadOnly Property ColumnName() As String
        Get
            Return _ColumnName
        End Get
    End Property


    Public ReadOnly Property CanContainHTMLContent() As Boolean
        Get
            Return _CanContainHTMLContent
        End Get
    End Property

    ''' <summary>
    ''' These properties can only be set as named arguments where the attribute is applied. Each
    ''' starts at its type's default, except DefaultColumn, which is explicitly None.
    ''' </summary>
    Private _FixedSelectedColumn As Boolean
    Public Property FixedSelectedColumn() As Boolean
        Get
            Return _FixedSelectedColumn
        End Get
        Set(value As Boolean)
            _FixedSelectedColumn = value
        End Set
    End Property

    Private _RequiredColumn As Boolean
    Public Property RequiredColumn() As Boolean
        Get
            Return _RequiredColumn
        End Get
        Set(value As Boolean)
            _RequiredColumn = value
        End Set
    End Property

    Private _DefaultColumn As DefaultColumnValue = DefaultColumnValue.None
    Public Property DefaultColumn() As DefaultColumnValue
        Get
            Return _DefaultColumn
        End Get
        Set(value As DefaultColumnValue)
            _DefaultColumn = value
        End Set
    End Property

    Private _HorizontalAlignment As HorizontalAlignmentReport
    Public Property HorizontalAlignment() As HorizontalAlignmentReport
        Get
            Return _HorizontalAlignment
        End Get
        Set(value As HorizontalAlignmentReport)
            _HorizontalAlignment = value
        End Set
    End Property

    Private _OutputFormatSetting As OutputFormatSetting
    Public Property OutputFormatSetting() As OutputFormatSetting
        Get
            Return _OutputFormatSetting
        End Get
        Set(value As OutputFormatSetting)
            _OutputFormatSetting = value
        End Set
    End Property

    Private _AlternativeBinding As String
    Public Property AlternativeBinding() As String
        Get
            Return _AlternativeBinding
        End Get
        Set(value As String)
            _AlternativeBinding = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False like the other Boolean settings.
    ''' </summary>
    Private _StopGroupRowCellMergeAsThisColumn As Boolean
    Public Property StopGroupRowCellMergeAsThisColumn() As Boolean
        Get
            Return _StopGroupRowCellMergeAsThisColumn
        End Get
        Set(value As Boolean)
            _StopGroupRowCellMergeAsThisColumn = value
        End Set
    End Property

End Class
