''' <summary>
''' Attribute that attaches search-parameter metadata to a property and holds no logic: it only
''' stores what the attribute usage passes and returns it unchanged. Because AllowMultiple is True,
''' one property can carry several of these, each told apart by its Key. Key, and optionally
''' DefaultParameter, come from the constructor and cannot change afterwards. Every other value is
''' writable, so it can be given as a named argument in the attribute usage. Unset properties keep
''' the field defaults below.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)> _
Public NotInheritable Class CustomSuchParameterAttribute
    Inherits Attribute

    ''' <summary>
    ''' Set only by the constructors and has no setter, so it is fixed for the attribute's lifetime.
    ''' </summary>
    Private _strKey As String

    ''' <summary>
    ''' The display and automation-ID strings start as String.Empty, so readers get an empty string
    ''' rather than Nothing when they are not set.
    ''' </summary>
    Private _DisplayName As String = String.Empty

    Private _DisplayNameFilter As String = String.Empty

    Private _AutomationID As String = String.Empty

    Private _BisAutomationID As String = String.Empty

    Private _ContainerAutomationID As String = String.Empty

    Private _DisableParameter As Boolean

    ''' <summary>
    ''' Defaults to 0 when not given, so several attributes without an OrderNumber tie at 0.
    ''' </summary>
    Private _OrderNumber As Integer

    Private _CharacterSpace As CharacterSpace = CharacterSpace.None

    ''' <summary>
    ''' Unlike the display and automation-ID strings, InsertGroupHeader and HyperlinkCommand have no
    ''' initializer and stay Nothing when not set.
    ''' </summary>
    Private _InsertGroupHeader As String

    Private _Zeitraum As Boolean

    Private _Required As Boolean

    ''' <summary>
    ''' Defaults to 0 when not set.
    ''' </summary>
    Private _MaxLenght As Integer

    Private _HyperlinkCommand As String

    ''' <summary>
    ''' Nullable so that the one-argument constructor leaves it Nothing, which keeps "not specified"
    ''' apart from an explicit False.
    ''' </summary>
    Private _booDefaultParameter As Boolean? = Nothing


    Public Sub New(ByVal Key As String)
        _strKey = Key
    End Sub


    ''' <summary>
    ''' Only this overload gives DefaultParameter a value. For example, New("k", False) makes
    ''' DefaultParameter return False, while New("k") makes it return Nothing.
    ''' </summary>
    Public Sub New(ByVal Key As String, ByVal DefaultParameter As Boolean)
        _strKey = Key
        _booDefaultParameter = DefaultParameter
    End Sub


    ReadOnly Property Key As String
        Get
            Return _strKey
        End Get
    End Property


    Public Property DisplayName As String
        Get
            Return _DisplayName
        End Get
        Set(value As String)
            _DisplayName = value
        End Set
    End Property


    Public Property DisplayNameFilter As String
        Get
            Return _DisplayNameFilter
        End Get
        Set(value As String)
            _DisplayNameFilter = value
        End Set
    End Property


    Public Property AutomationID As String
        Get
            Return _AutomationID
        End Get
        Set(value As String)
            _AutomationID = value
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


    Public Property DisableParameter As Boolean
        Get
            Return _DisableParameter
        End Get
        Set(value As Boolean)
            _DisableParameter = value
        End Set
    End Property


    Public Property OrderNumber As Integer
        Get
            Return _OrderNumber
        End Get
        Set(value As Integer)
            _OrderNumber = value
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


    Public Property InsertGroupHeader As String
        Get
            Return _InsertGroupHeader
        End Get
        Set(value As String)
            _InsertGroupHeader = value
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


    Public Property Required As Boolean
        Get
            Return _Required
        End Get
        Set(value As Boolean)
            _Required = value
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
    ''' Read-only. Callers must handle Nothing as well as True and False.
    ''' </summary>
    ReadOnly Property DefaultParameter As Boolean?
        Get
            Return _booDefaultParameter
        End Get
    End Property

End Class
