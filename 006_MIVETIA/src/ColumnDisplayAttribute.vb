''' <summary>
''' Property attribute that describes how the property appears as a grid column: order, whether it
''' is a default column, display name, width and width unit, plus named settings for templates,
''' alignment, editing, data type, sorting and print layout. Every constructor overload ends in the
''' five-argument one. Overloads given a pixel width choose Pixel; those given no width choose
''' Automatisch with width 0. The five constructor values are read-only afterwards, while the
''' remaining properties are set by name where the attribute is applied.
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class ColumnDisplayAttribute
    Inherits Attribute

    ''' <summary>
    ''' None carries Browsable(False), so designers that honour that attribute hide it. No
    ''' constructor picks None by itself: they choose Automatisch or Pixel unless a width type is
    ''' passed in.
    ''' </summary>
    Public Enum ColumnWidthType
        <System.ComponentModel.Browsable(False)> _
        None
        Automatisch
        <System.ComponentModel.Description("fixe Breite in Bildpunkten (Pixel)")> _
        Pixel
        <System.ComponentModel.Description("Verhältnis zur max. Bildschirmbreite")> _
        Stern
    End Enum
    Public Enum ColumnHorizontalAlignment
        [Default]
        Left
        Right
        Center
        Stretch
    End Enum
    ''' <summary>
    ''' Ziffern and Buchstaben are aliases with the same underlying values as Integer and
    ''' NurBuchstaben, so they compare equal, and ToString on such a value returns only one of the
    ''' two names.
    ''' </summary>
    Public Enum MIVETIADataType
        None
        [Default]
        [Integer]
        [Double]
        BuchstabenUndZiffern
        NurBuchstaben
        Telefonnummer
        Ort
        Strasse
        Ziffern = [Integer]
        Buchstaben = NurBuchstaben
    End Enum

    Private Const StandardWidthType As ColumnWidthType = ColumnWidthType.Automatisch
    Private Const StandardWidth As Decimal = 0

    ''' <summary>
    ''' Shortest overload: not a default column, empty display name, width 0, Automatisch.
    ''' </summary>
    Public Sub New(ByVal OrderNumber As Integer)
        Me.New(OrderNumber, False, String.Empty, 0, ColumnWidthType.Automatisch)
    End Sub
    Public Sub New(ByVal OrderNumber As Integer, ByVal DisplayName As String)
        Me.New(OrderNumber, False, DisplayName, 0, ColumnWidthType.Automatisch)
    End Sub
    Public Sub New(ByVal OrderNumber As Integer, ByVal DefaultColumn As Boolean)
        Me.New(OrderNumber, DefaultColumn, String.Empty, 0, ColumnWidthType.Automatisch)
    End Sub
    Public Sub New(ByVal OrderNumber As Integer, ByVal DefaultColumn As Boolean, ByVal DisplayName As String)
        Me.New(OrderNumber, DefaultColumn, DisplayName, 0, ColumnWidthType.Automatisch)
    End Sub
    ''' <summary>
    ''' Giving a pixel width switches the unit to Pixel; New(3, True, "Name", 120) yields
    ''' OrderNumber 3, DefaultColumn True, DefaultWidth 120, DefaultWidthType Pixel.
    ''' </summary>
    Public Sub New(ByVal OrderNumber As Integer, ByVal DefaultColumn As Boolean, ByVal DisplayName As String, ByVal DefaultPixelWidth As Double)
        Me.New(OrderNumber, DefaultColumn, DisplayName, DefaultPixelWidth, ColumnWidthType.Pixel)
    End Sub
    Public Sub New(ByVal OrderNumber As Integer, ByVal DefaultColumn As Boolean, ByVal DefaultPixelWidth As Double)
        Me.New(OrderNumber, DefaultColumn, String.Empty, DefaultPixelWidth, ColumnWidthType.Pixel)
    End Sub
    ''' <summary>
    ''' Apart from the full overload, this is the only one that lets the caller pick the unit, for
    ''' example Stern; the display name stays empty.
    ''' </summary>
    Public Sub New(ByVal OrderNumber As Integer, ByVal DefaultColumn As Boolean, ByVal DefaultWidth As Double, ByVal DefaultWidthType As ColumnWidthType)
        Me.New(OrderNumber, DefaultColumn, String.Empty, DefaultWidth, DefaultWidthType)
    End Sub
    ''' <summary>
    ''' All other overloads delegate here, so this is the single place the read-only values are
    ''' stored.
    ''' </summary>
    Public Sub New(ByVal OrderNumber As Integer, ByVal DefaultColumn As Boolean, ByVal DisplayName As String, ByVal DefaultWidth As Double, ByVal DefaultWidthType As ColumnWidthType)
        _intOrderNumber = OrderNumber
        _booDefaultColumn = DefaultColumn
        _strDisplayName = DisplayName
        _dblDefaultWidth = DefaultWidth
        _objDefaultWidthType = DefaultWidthType
    End Sub

    ''' <summary>
    ''' The constructor overwrites all five of these fields. _strDisplayName is Nothing only if a
    ''' caller passes Nothing, because the shorter overloads pass String.Empty.
    ''' </summary>
    Private _objDefaultWidthType As ColumnWidthType = ColumnWidthType.Automatisch
    Private _intOrderNumber As Integer = 0
    Private _dblDefaultWidth As Double = 0
    Private _strDisplayName As String
    Private _booDefaultColumn As Boolean
    ''' <summary>
    ''' Assigning Nothing to a Double or Integer gives 0, so MinWidth and SortOrderNumber start at
    ''' 0.
    ''' </summary>
    Public Property MinWidth() As Double = Nothing
    Public Property SortOrderNumber() As Integer = Nothing
    Public Property ValueConverter() As String = String.Empty
    Public Property CellTemplate() As String = String.Empty
    Public Property CellEditingTemplate() As String = String.Empty
    Public Property HorizontalAlignment() As ColumnHorizontalAlignment = ColumnHorizontalAlignment.Default
    Public Property HeaderHorizontalAlignment() As ColumnHorizontalAlignment = ColumnHorizontalAlignment.Default
    Public Property DateFormat() As String = String.Empty
    Public Property HeaderTemplate() As String = String.Empty
    Public Property GridSettingsVisibility() As Boolean = True
    Public Property DataType() As MIVETIADataType = MIVETIADataType.None
    Public Property Required() As Boolean = False
    Public Property IsEditable() As Boolean = True
    Public Property IsValue() As Boolean = False
    Public Property IsGroup() As Boolean = False
    Public Property CellStyle() As String = String.Empty
    ''' <summary>
    ''' DisableColumn, MaxLength, LayoutObjectType and Sonderfunktion have no initializer and start
    ''' at False or 0.
    ''' </summary>
    Public Property DisableColumn() As Boolean
    Public Property MaxLength() As Integer
    Public Property FlatHierachie() As Boolean = True
    Public Property LayoutObjectType() As Integer
    Public Property Sonderfunktion() As Boolean
    Public Property ColumnHeader() As String = String.Empty

    ''' <summary>
    ''' Print settings are kept apart from the screen width values above; by default there is no
    ''' fill, width 0, no word wrap and no HTML content.
    ''' </summary>
    Public Property PrintFill() As Boolean = False
    Public Property PrintWidth() As Integer = 0
    Public Property PrintWordWrap() As Boolean = False
    Public Property PrintCanContainHTMLContent() As Boolean = False

    Public Property CanUserSort() As Boolean = False

    Public ReadOnly Property DefaultWidthType() As ColumnWidthType
        Get
            Return _objDefaultWidthType
        End Get
    End Property
    Public ReadOnly Property OrderNumber() As Integer
        Get
            Return _intOrderNumber
        End Get
    End Property
    Public ReadOnly Property DefaultWidth() As Double
        Get
            Return _dblDefaultWidth
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String
        Get
            Return _strDisplayName
        End Get
    End Property
    Public ReadOnly Property DefaultColumn() As Boolean
        Get
            Return _booDefaultColumn
        End Get
    End Property

    Public Property FormatString() As String = String.Empty
End Class
