''' <summary>
''' Attribute, at most one per property, that describes how that property appears as a search
''' parameter. The four shorter constructors all chain into the five-argument one. They fill in
''' False for DefaultParameter and String.Empty for DisplayName and ItemsSource where those are not
''' passed. After construction, OrderNumber, DisplayName, AutomationID, DefaultParameter and
''' ItemsSource are read-only. The remaining settings are writable properties, given as named
''' arguments in the attribute usage, and keep their field defaults otherwise.
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class SuchParameterAttribute
    Inherits Attribute

    ''' <summary>
    ''' Every constructor ends in the five-argument overload, which overwrites this, so the
    ''' initializer value is never observed. The same holds for _strAutomationID.
    ''' </summary>
    Private _intOrderNumber As Integer = 0

    Private _strDisplayName As String

    Private _strAutomationID As String = Nothing

    Private _booDefaultParameter As Boolean

    Private _strItemsSource As String

    ''' <summary>
    ''' When not set, this holds the enum's zero value.
    ''' </summary>
    Private _DataType As ColumnDisplayAttribute.MIVETIADataType

    ''' <summary>
    ''' Width stays 0 unless a named argument sets it.
    ''' </summary>
    Private _Width As Integer = 0

    ''' <summary>
    ''' The event and automation-ID strings default to String.Empty. BisProperty, ItemTemplate,
    ''' Converter, Enabled and the other uninitialized strings default to Nothing.
    ''' </summary>
    Private _EventName As String = String.Empty

    Private _EventCommandName As String = String.Empty

    Private _BisProperty As String

    Private _BisAutomationID As String = String.Empty

    Private _ContainerAutomationID As String = String.Empty

    Private _ItemTemplate As String 'Hinzugefügt am 26.10.16: das Template was für ein Item-Combo oder Item-List verwendet werden soll

    ''' <summary>
    ''' Sonderfunktion, LayoutObjectType, DisableParameter, Required and Zeitraum likewise start at
    ''' their type's zero or False value.
    ''' </summary>
    Private _SubFilter As Boolean = False

    Private _LayoutObjectType As Integer

    Private _Sonderfunktion As Sonderfunktion

    Private _DisableParameter As Boolean

    Private _Required As Boolean

    Private _InsertGroupHeader As String

    Private _Converter As String

    Private _Zeitraum As Boolean

    ''' <summary>
    ''' This is the only Boolean that defaults to True, so it stays on unless the usage sets it to
    ''' False.
    ''' </summary>
    Private _ShowDeleteButtonListen As Boolean = True

    Private _CharacterSpace As CharacterSpace = CharacterSpace.None

    ''' <summary>
    ''' Stored as text rather than Boolean. It is held as given and not parsed here.
    ''' </summary>
    Private _Enabled As String

    Private _MaxLenght As Integer

    Private _HyperlinkCommand As String

    Private _DisplayNameFilter As String = String.Empty

    ''' <summary>
    ''' Auto-implemented properties that default to String.Empty and can be set as named arguments
    ''' like the other writable properties.
    ''' </summary>
    Public Property PropertyNameAlleZutreffend As String = String.Empty

    Public Property PropertyNameAlleZutreffendVisibility As String = String.Empty

    ''' <summary>
    ''' Example: New("id", 3) runs New("id", 3, False, String.Empty, String.Empty).
    ''' </summary>
    Public Sub New(ByVal AutomationID As String, ByVal OrderNumber As Integer)
        Me.New(AutomationID, OrderNumber, False, String.Empty, String.Empty)
    End Sub


    ''' <summary>
    ''' Passing a DisplayName alone leaves DefaultParameter False and ItemsSource empty.
    ''' </summary>
    Public Sub New(ByVal AutomationID As String, ByVal OrderNumber As Integer, ByVal DisplayName As String)
        Me.New(AutomationID, OrderNumber, False, DisplayName, String.Empty)
    End Sub


    ''' <summary>
    ''' For example, New("id", 3, True) sets DefaultParameter to True while DisplayName and
    ''' ItemsSource stay String.Empty.
    ''' </summary>
    Public Sub New(ByVal AutomationID As String, ByVal OrderNumber As Integer, ByVal DefaultParameter As Boolean)
        Me.New(AutomationID, OrderNumber, DefaultParameter, String.Empty, String.Empty)
    End Sub


    Public Sub New(ByVal AutomationID As String, ByVal OrderNumber As Integer, ByVal DefaultParameter As Boolean, ByVal DisplayName As String)
        Me.New(AutomationID, OrderNumber, DefaultParameter, DisplayName, String.Empty)
    End Sub


    ''' <summary>
    ''' Stores all five arguments as given, without checks. A Nothing AutomationID or DisplayName is
    ''' kept as Nothing.
    ''' </summary>
    Public Sub New(ByVal AutomationID As String, ByVal OrderNumber As Integer, ByVal DefaultParameter As Boolean, ByVal DisplayName As String, ByVal ItemsSource As String)
        _intOrderNumber = OrderNumber
        _booDefaultParameter = DefaultParameter
        _strDisplayName = DisplayName
        _strItemsSource = ItemsSource
        _strAutomationID = AutomationID
    End Sub


    ''' <summary>
    ''' The five constructor values have no setters, so they cannot be named arguments and must be
    ''' passed positionally.
    ''' </summary>
    ReadOnly Property OrderNumber As Integer
        Get
            Return _intOrderNumber
        End Get
    End Property


    ReadOnly Property DisplayName As String
        Get
            Return _strDisplayName
        End Get
    End Property


    ReadOnly Property AutomationID As String
        Get
            Return _strAutomationID
        End Get
    End Property


    ''' <summary>
    ''' A plain Boolean, unlike the nullable one on CustomSuchParameterAttribute, so "not given" and
    ''' False read the same here.
    ''' </summary>
    ReadOnly Property DefaultParameter As Boolean
        Get
            Return _booDefaultParameter
        End Get
    End Property


    ReadOnly Property ItemsSource As String
        Get
            Return _strItemsSource
        End Get
    End Property


    ''' <summary>
    ''' With no access modifier, this and the other unmarked properties are Public, which is the
    ''' default for VB properties.
    ''' </summary>
    Property DataType As ColumnDisplayAttribute.MIVETIADataType
        Get
            Return _DataType
        End Get
        Set(value As ColumnDisplayAttribute.MIVETIADataType)
            _DataType = value
        End Set
    End Property


    Public Property Width As Integer
        Get
            Return _Width
        End Get
        Set(value As Integer)
            _Width = value
        End Set
    End Property


    Property EventName As String
        Get
            Return _EventName
        End Get
        Set(value As String)
            _EventName = value
        End Set
    End Property


    Property EventCommandName As String
        Get
            Return _EventCommandName
        End Get
        Set(value As String)
            _EventCommandName = value
        End Set
    End Property


    Property BisProperty As String
        Get
            Return _BisProperty
        End Get
        Set(value As String)
            _BisProperty = value
        End Set
    End Property


    Public Property BisAutomationID As String
        Get
            Return _BisAutomationID
        End Get
        Set(value As String)
            _BisAutomationID = value
        End Set
    End Property


    Public Property ContainerAutomationID As String
        Get
            Return _ContainerAutomationID
        End Get
        Set(value As String)
            _ContainerAutomationID = value
        End Set
    End Property


    Public Property ItemTemplate As String
        Get
            Return _ItemTemplate
        End Get
        Set(value As String)
            _ItemTemplate = value
        End Set
    End Property


    Public Property SubFilter As Boolean
        Get
            Return _SubFilter
        End Get
        Set(value As Boolean)
            _SubFilter = value
        End Set
    End Property


    Public Property LayoutObjectType As Integer
        Get
            Return _LayoutObjectType
        End Get
        Set(value As Integer)
            _LayoutObjectType = value
        End Set
    End Property


    Public Property Sonderfunktion As Sonderfunktion
        Get
            Return _Sonderfunktion
        End Get
        Set(value As Sonderfunktion)
            _Sonderfunktion = value
        End Set
    End Property


    Public Property DisableParameter As Boolean
        Get
            Return _DisableParameter
        End Get
        Set(value As Boolean)
            _DisableParameter = value
        End Set
    End Property


    Public Property Required As Boolean
        Get
            Return _Required
        End Get
        Set(value As Boolean)
            _Required = value
        End Set
    End Property


    Public Property InsertGroupHeader As String
        Get
            Return _InsertGroupHeader
        End Get
        Set(value As String)
            _InsertGroupHeader = value
        End Set
    End Property


    Public Property Converter As String
        Get
            Return _Converter
        End Get
        Set(value As String)
            _Converter = value
        End Set
    End Property


    Public Property Zeitraum As Boolean
        Get
            Return _Zeitraum
        End Get
        Set(value As Boolean)
            _Zeitraum = value
        End Set
    End Property


    ''' <summary>
    ''' Returns True unless the attribute usage turned it off.
    ''' </summary>
    Public Property ShowDeleteButtonListen As Boolean
        Get
            Return _ShowDeleteButtonListen
        End Get
        Set(value As Boolean)
            _ShowDeleteButtonListen = value
        End Set
    End Property


    Public Property CharacterSpace As CharacterSpace
        Get
            Return _CharacterSpace
        End Get
        Set(value As CharacterSpace)
            _CharacterSpace = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when not set, because _Enabled has no initializer.
    ''' </summary>
    Public Property Enabled As String
        Get
            Return _Enabled
        End Get
        Set(value As String)
            _Enabled = value
        End Set
    End Property


    Public Property MaxLenght As Integer
        Get
            Return _MaxLenght
        End Get
        Set(value As Integer)
            _MaxLenght = value
        End Set
    End Property

    Property HyperlinkCommand As String
        Get
            Return _HyperlinkCommand
        End Get
        Set(value As String)
            _HyperlinkCommand = value
        End Set
    End Property


    ''' <summary>
    ''' Returns String.Empty rather than Nothing when not set.
    ''' </summary>
    Public Property DisplayNameFilter As String
        Get
            Return _DisplayNameFilter
        End Get
        Set(value As String)
            _DisplayNameFilter = value
        End Set
    End Property

End Class
