<AttributeUsage(AttributeTargets.Property)>
Public NotInheritable Class PrintDefaultColumnAttribute
    Inherits Attribute


    ''' <summary>
    ''' Sets only a fixed width. WordWrap and Fill keep their False defaults and ColumnName
    ''' stays Nothing.
    ''' </summary>
    Public Sub New(Width As Integer, CanContainHTMLContent As Boolean)
        _Width = Width
        _CanContainHTMLContent = CanContainHTMLContent
    End Sub

    ''' <summary>
    ''' The type of the first argument selects this overload over the Integer one. Width stays
    ''' 0, so a fill column has no fixed width.
    ''' </summary>
    Public Sub New(Fill As Boolean, CanContainHTMLContent As Boolean)
        _Fill = Fill
        _CanContainHTMLContent = CanContainHTMLContent
    End Sub

    ''' <summary>
    ''' This overload and the WordWrap overload below differ only in the type of the second
    ''' argument: a String column name here, a Boolean there.
    ''' </summary>
    Public Sub New(Width As Integer, ColumnName As String, CanContainHTMLContent As Boolean)
        Me.New(Width, CanContainHTMLContent)
        _ColumnName = ColumnName
    End Sub

    Public Sub New(Width As Integer, WordWrap As Boolean, CanContainHTMLContent As Boolean)
        Me.New(Width, CanContainHTMLContent)
        _WordWrap = WordWrap
    End Sub

    ''' <summary>
    ''' Chains through the WordWrap overload and then the width-only one, so Width, WordWrap and
    ''' CanContainHTMLContent are set before Fill.
    ''' </summary>
    Public Sub New(Width As Integer, WordWrap As Boolean, Fill As Boolean, CanContainHTMLContent As Boolean)
        Me.New(Width, WordWrap, CanContainHTMLContent)
        _Fill = Fill
    End Sub

    ''' <summary>
    ''' Chains through the ColumnName overload. WordWrap and Fill are assigned afterwards
    ''' because no shorter overload takes them together with a column name.
    ''' </summary>
    Public Sub New(Width As Integer, ColumnName As String, WordWrap As Boolean, Fill As Boolean, CanContainHTMLContent As Boolean)
        Me.New(Width, ColumnName, CanContainHTMLContent)
        _WordWrap = WordWrap
        _Fill = Fill
    End Sub

    Private _Width As Integer
    Public ReadOnly Property Width As Integer
        Get
            Return _Width
        End Get
    End Property

    Private _WordWrap As Boolean = False
    Public ReadOnly Property WordWrap As Boolean
        Get
            Return _WordWrap
        End Get
    End Property

    Private _Fill As Boolean = False
    Public ReadOnly Property Fill As Boolean
        Get
            Return _Fill
        End Get
    End Property

    Private _ColumnName As String = Nothing
    Public ReadOnly Property ColumnName As String
        Get
            Return _ColumnName
        End Get
    End Property


    Private _CanContainHTMLContent As Boolean
    Public ReadOnly Property CanContainHTMLContent As Boolean
        Get
            Return _CanContainHTMLContent
        End Get
    End Property

    ''' <summary>
    ''' Writable properties like this one can only be set as named arguments in the attribute
    ''' usage, not through a constructor.
    ''' </summary>
    Private _FixedSelectedColumn As Boolean
    Public Property FixedSelectedColumn As Boolean
        Get
            Return _FixedSelectedColumn
        End Get
        Set(value As Boolean)
            _FixedSelectedColumn = value
        End Set
    End Property

    Private _RequiredColumn As Boolean
    Public Property RequiredColumn As Boolean
        Get
            Return _RequiredColumn
        End Get
        Set(value As Boolean)
            _RequiredColumn = value
        End Set
    End Property

    ''' <summary>
    ''' Has three states, so None can mean the column has no stated default, which a Boolean
    ''' could not express.
    ''' </summary>
    Public Enum DefaultColumnValue
        None
        [True]
        [False]
    End Enum


    Private _DefaultColumn As DefaultColumnValue = DefaultColumnValue.None
    Public Property DefaultColumn As DefaultColumnValue
        Get
            Return _DefaultColumn
        End Get
        Set(value As DefaultColumnValue)
            _DefaultColumn = value
        End Set
    End Property

    ''' <summary>
    ''' HorizontalAlignment and OutputFormatSetting have no initializer and start at the default
    ''' values of their types.
    ''' </summary>
    Private _HorizontalAlignment As HorizontalAlignmentReport
    Public Property HorizontalAlignment As HorizontalAlignmentReport
        Get
            Return _HorizontalAlignment
        End Get
        Set(value As HorizontalAlignmentReport)
            _HorizontalAlignment = value
        End Set
    End Property

    Private _OutputFormatSetting As OutputFormatSetting
    Public Property OutputFormatSetting As OutputFormatSetting
        Get
            Return _OutputFormatSetting
        End Get
        Set(value As OutputFormatSetting)
            _OutputFormatSetting = value
        End Set
    End Property

End Class

''' <summary>
''' Attribute arguments must be compile-time constants, so new properties here need a type such
''' as String, Integer, Double, Boolean or an enum to be settable in the usage. For the same
''' reason templates, converters and styles can only be given by name as strings.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public NotInheritable Class ColumnDisplayAttribute
    Inherits Attribute


    ''' <summary>
    '''     Dieses Attribute wird verwendet in Tabellen und Berichten.
    '''     Diese Klasse ermöglicht die Kontrolle über verschiedene Aspekte der Verwendung von Eigenschaften,
    '''     die Business Klassen zugehören. Es ist das Ziel um die View (die Darstellung (Fonts, Farbe, Verhalten,
    '''     Bedienung, ...)) von den Business Klassen (Fachklassen) zu abstrahieren. Dadurch werden die Business Klassen
    '''     vollkommen Platform-unabhängig.
    ''' </summary>
    ''' <param name="OrderNumber">Reihenfolgenummer der Spalte in der Tabelle, sowie Eigenschaft für PropertyGrid</param>
    Public Sub New(OrderNumber As Integer)
        ' Without a width the column is sized Automatisch with width 0, and the display name
        ' is String.Empty, not Nothing.
        Me.New(OrderNumber, False, String.Empty, 0, ColumnWidthType.Automatisch)
    End Sub

    Public Sub New(OrderNumber As Integer, DisplayName As String)
        Me.New(OrderNumber, False, DisplayName, 0, ColumnWidthType.Automatisch)
    End Sub

    Public Sub New(OrderNumber As Integer, DefaultColumn As Boolean)
        Me.New(OrderNumber, DefaultColumn, String.Empty, 0, ColumnWidthType.Automatisch)
    End Sub

    Public Sub New(OrderNumber As Integer, DefaultColumn As Boolean, DisplayName As String)
        Me.New(OrderNumber, DefaultColumn, DisplayName, 0, ColumnWidthType.Automatisch)
    End Sub

    ''' <summary>
    ''' Giving a width without a type selects Pixel. An integer literal width widens to Double
    ''' and lands here or in the next overload.
    ''' </summary>
    Public Sub New(OrderNumber As Integer, DefaultColumn As Boolean, DisplayName As String, DefaultPixelWidth As Double)
        Me.New(OrderNumber, DefaultColumn, DisplayName, DefaultPixelWidth, ColumnWidthType.Pixel)
    End Sub

    Public Sub New(OrderNumber As Integer, DefaultColumn As Boolean, DefaultPixelWidth As Double)
        Me.New(OrderNumber, DefaultColumn, String.Empty, DefaultPixelWidth, ColumnWidthType.Pixel)
    End Sub

    ''' <summary>
    ''' This is the only shorter overload that lets the caller pick the width type, for example
    ''' Stern with a ratio instead of pixels.
    ''' </summary>
    Public Sub New(OrderNumber As Integer, DefaultColumn As Boolean, DefaultWidth As Double, DefaultWidthType As ColumnWidthType)
        Me.New(OrderNumber, DefaultColumn, String.Empty, DefaultWidth, DefaultWidthType)
    End Sub

    ''' <summary>
    ''' Every other constructor chains here, so this is the only place the read-only values are
    ''' set. A new overload must also chain here, or the width type keeps its initial value.
    ''' </summary>
    Public Sub New(OrderNumber As Integer, DefaultColumn As Boolean, DisplayName As String, DefaultWidth As Double, DefaultWidthType As ColumnWidthType)
        _intOrderNumber = OrderNumber
        _booDefaultColumn = DefaultColumn
        _strDisplayName = DisplayName
        _dblDefaultWidth = DefaultWidth
        _objDefaultWidthType = DefaultWidthType
    End Sub

    Public Property MinWidth As Double = 0

    Public Property SortOrderNumber As Integer = 0

    ''' <summary>
    '''     Wird verwendet für komplexe Anzeige (Textanzeige geht über mehrere Entities bzw. mit Zusammenfügen verschiedener
    '''     Entities
    ''' </summary>
    Public Property ValueConverter As String = String.Empty

    Public Property CellTemplate As String = String.Empty

    Public Property CellEditingTemplate As String = String.Empty

    ''' <summary>
    '''     horizontale Ausrichtung einer Spalte
    '''     Text: Default-Ausrichtung
    '''     Zahlen: Rechts
    '''     Bilder. Links
    ''' </summary>
    Public Enum ColumnHorizontalAlignment
        [Default]
        Left
        Right
        Center
        Stretch
    End Enum

    Public Property HorizontalAlignment As ColumnHorizontalAlignment = ColumnHorizontalAlignment.Default

    Public Property HeaderHorizontalAlignment As ColumnHorizontalAlignment = ColumnHorizontalAlignment.Default

    Public Property DateFormat As String = String.Empty

    Public Property HeaderTemplate As String = String.Empty

    ''' <summary>
    '''     legt das Verhalten der Spalte fest (sichtbar/unsichtbar)
    '''     keine Angabe: Sichtbarkeit der Spalte wird festgelegt (default: sichtbar)
    ''' </summary>
    Public Property GridSettingsVisibility As Boolean = True

    ''' <summary>
    ''' None is listed first, so it is the zero value and distinct from Default.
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
    End Enum

    Public Property DataType As MIVETIADataType = MIVETIADataType.None

    ''' <summary>
    '''     Benötigt Feld, welches mit Wert und Kennzeichnung als Pflichtfeld gefüllt sein muss, um entsprechende Aktion
    '''     anzubieten/ausführen
    ''' </summary>
    Public Property Required As Boolean = False

    ''' <summary>
    '''     Eigenschaften der Elemente können hier als editierbar oder nicht editierbar festgelegt werden.
    ''' </summary>
    Public Property IsEditable As Boolean = True

    Public Property IsValue As Boolean = False


    Public Property IsGroup As Boolean = False

    ''' <summary>
    '''     zeigt auf eine Resource in der Datei Style.xaml
    ''' </summary>
    Public Property CellStyle As String = String.Empty


    Public Property DisableColumn As Boolean

    Public Property MaxLength As Integer

    Public Property FlatHierachie As Boolean = True

    Public Property LayoutObjectType As Integer

    Public Property Sonderfunktion As Boolean

    Public Property ColumnHeader As String = String.Empty

    ''' <summary>
    ''' These repeat the width, fill, word-wrap and HTML options of PrintDefaultColumnAttribute.
    ''' Here they default to 0 and False.
    ''' </summary>
    Public Property PrintFill As Boolean = False
    Public Property PrintWidth As Integer = 0
    Public Property PrintWordWrap As Boolean = False
    Public Property PrintCanContainHTMLContent As Boolean = False


    Private Const StandardWidthType As ColumnWidthType = ColumnWidthType.Automatisch

    ''' <summary>
    ''' None is the zero value, so a ColumnWidthType left unassigned reads as None rather than
    ''' Automatisch. The Browsable and Description attributes are metadata for editors that list
    ''' these values.
    ''' </summary>
    Public Enum ColumnWidthType
        <ComponentModel.Browsable(False)>
        None
        Automatisch
        <ComponentModel.Description("fixe Breite in Bildpunkten (Pixel)")>
        Pixel
        <ComponentModel.Description("Verhältnis zur max. Bildschirmbreite")>
        Stern
    End Enum

    ''' <summary>
    '''     Standardmäßige Angabe einer sinnvollen Breite in der Tabelle
    ''' </summary>
    Public ReadOnly Property DefaultWidthType As ColumnWidthType
        Get
            Return _objDefaultWidthType
        End Get
    End Property

    ''' <summary>
    '''     Reihenfolgenummer der Spalte in der Tabelle, sowie Eigenschaft für PropertyGrid
    '''     Kann auch als Prioritätszahl ausgewertet werden!
    ''' </summary>
    Public ReadOnly Property OrderNumber As Integer
        Get
            Return _intOrderNumber
        End Get
    End Property

    ''' <summary>
    '''     Standarbreite der Spalte in der Tabelle
    ''' </summary>
    Public ReadOnly Property DefaultWidth As Double
        Get
            Return _dblDefaultWidth
        End Get
    End Property

    ''' <summary>
    '''     Standardanzeige des Spaltennamens in der Tabelle, sowie Eigenschaft für PropertyGrid
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            Return _strDisplayName
        End Get
    End Property


    ''' <summary>
    '''     Standardspalte
    ''' </summary>
    Public ReadOnly Property DefaultColumn As Boolean
        Get
            Return _booDefaultColumn
        End Get
    End Property

    Public Property FormatString As String = String.Empty

    Private Const StandardWidth As Decimal = 0
    Private ReadOnly _objDefaultWidthType As ColumnWidthType = StandardWidthType
    Private ReadOnly _intOrderNumber As Integer = 0
    Private ReadOnly _dblDefaultWidth As Double = 0
    Private ReadOnly _strDisplayName As String
    Private ReadOnly _booDefaultColumn As Boolean
End Class

''' <summary>
'''     Spalte deaktivieren - kann auch Einschränkung auf enthaltenen Wert enthalten (Exclusive bei .isColumnDisabled)
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=True)>
Public NotInheritable Class DisableColumnAttribute
    Inherits Attribute

    ''' <summary>
    ''' AllowMultiple lets a field carry several of these, each with its own Exclusive flag and
    ''' value list. With no values the list is empty and Exclusive is False.
    ''' </summary>
    Public Sub New(ByVal ParamArray ValuesToDisable As String())
        Me.New(False, ValuesToDisable)
    End Sub

    ''' <summary>
    ''' A usage with only True selects this overload, which gives Exclusive True and an empty
    ''' value list.
    ''' </summary>
    Public Sub New(ByVal Exclusive As Boolean, ByVal ParamArray ValuesToDisable As String())
        _booExclusive = Exclusive
        _genValuesToDisable.AddRange(ValuesToDisable)
    End Sub

    Public ReadOnly Property ValuesToDisable As List(Of String)
        Get
            Return _genValuesToDisable
        End Get
    End Property

    Public ReadOnly Property Exclusive As Boolean
        Get
            Return _booExclusive
        End Get
    End Property

    Private ReadOnly _genValuesToDisable As New List(Of String)
    Private ReadOnly _booExclusive As Boolean
End Class

<AttributeUsage(AttributeTargets.Property)>
Public NotInheritable Class SuchParameterAttribute
    Inherits Attribute

    Private ReadOnly _intOrderNumber As Integer = 0
    Private ReadOnly _strDisplayName As String
    Private ReadOnly _strAutomationID As String = Nothing
    Private ReadOnly _booDefaultParameter As Boolean
    Private ReadOnly _strItemsSource As String

    ''' <summary>
    '''     Dieses Attribute wird verwendet in:
    '''     Suchparametern (linkes Flyout, Filtercontrol,...),
    '''     rechte Flyouts (aktive Tabelle, Anzeige, Kopf, ...) und Popups.
    ''' </summary>
    ''' <param name="AutomationID">Automation ID</param>
    ''' <param name="OrderNumber">Reihenfolgenummer der Spalte in der Tabelle, sowie Eigenschaft für PropertyGrid</param>
    Public Sub New(AutomationID As String, OrderNumber As Integer)
        ' Every overload requires AutomationID. An omitted DisplayName or ItemsSource becomes
        ' String.Empty, not Nothing.
        Me.New(AutomationID, OrderNumber, False, String.Empty, String.Empty)
    End Sub

    ''' <summary>
    ''' Differs from the next overload only in the type of the third argument: a display name
    ''' String here, a DefaultParameter Boolean there.
    ''' </summary>
    Public Sub New(AutomationID As String, OrderNumber As Integer, DisplayName As String)
        Me.New(AutomationID, OrderNumber, False, DisplayName, String.Empty)
    End Sub

    Public Sub New(AutomationID As String, OrderNumber As Integer, DefaultParameter As Boolean)
        Me.New(AutomationID, OrderNumber, DefaultParameter, String.Empty, String.Empty)
    End Sub

    Public Sub New(AutomationID As String, OrderNumber As Integer, DefaultParameter As Boolean, DisplayName As String)
        Me.New(AutomationID, OrderNumber, DefaultParameter, DisplayName, String.Empty)
    End Sub

    Public Sub New(AutomationID As String, OrderNumber As Integer, DefaultParameter As Boolean, DisplayName As String, ItemsSource As String)
        _intOrderNumber = OrderNumber
        _booDefaultParameter = DefaultParameter
        _strDisplayName = DisplayName
        _strItemsSource = ItemsSource
        _strAutomationID = AutomationID
    End Sub

    ''' <summary>
    '''     Reihenfolgenummer der Spalte in der Tabelle, sowie Eigenschaft für PropertyGrid
    ''' </summary>
    Public ReadOnly Property OrderNumber As Integer
        Get
            Return _intOrderNumber
        End Get
    End Property

    ''' <summary>
    '''     Standardanzeige des Spaltennamens in der Tabelle, sowie Eigenschaft für PropertyGrid
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            Return _strDisplayName
        End Get
    End Property

    Public ReadOnly Property AutomationID As String
        Get
            Return _strAutomationID
        End Get
    End Property

    Public ReadOnly Property DefaultParameter As Boolean
        Get
            Return _booDefaultParameter
        End Get
    End Property

    Public ReadOnly Property ItemsSource As String
        Get
            Return _strItemsSource
        End Get
    End Property

    ''' <summary>
    ''' Has no initializer, so it starts at the zero value None.
    ''' </summary>
    Public Property DataType As ColumnDisplayAttribute.MIVETIADataType

    Public Property Width As Integer = 0

    Public Property EventName As String = String.Empty

    Public Property EventCommandName As String = String.Empty

    ''' <summary>
    '''     Von und Bis mit Group Key
    ''' </summary>
    Public Property BisProperty As String

    Public Property BisAutomationID As String = String.Empty

    Public Property ContainerAutomationID As String = String.Empty

    ''' <summary>
    ''' Unlike most string settings here, this one has no initializer and is Nothing until set.
    ''' The same holds for BisProperty, InsertGroupHeader, Converter, Enabled and
    ''' HyperlinkCommand.
    ''' </summary>
    Public Property ItemTemplate As String

    Public Property SubFilter As Boolean = False

    Public Property LayoutObjectType As Integer

    ''' <summary>
    ''' This property is of type Sonderfunktion, while the property of the same name on
    ''' ColumnDisplayAttribute is a Boolean.
    ''' </summary>
    Public Property Sonderfunktion As Sonderfunktion

    Public Property DisableParameter As Boolean

    Public Property Required As Boolean

    Public Property InsertGroupHeader As String

    Public Property Converter As String

    Public Property Zeitraum As Boolean
    Public Property ShowDeleteButtonListen As Boolean = True

    Public Property CharacterSpace As CharacterSpace = CharacterSpace.None

    Public Property Enabled As String

    ''' <summary>
    '''     Kann symbolische Kommandos oder echte HYPERLINKS sein
    ''' </summary>
    Public Property HyperlinkCommand As String

    Public Property DisplayNameFilter As String = String.Empty

End Class
