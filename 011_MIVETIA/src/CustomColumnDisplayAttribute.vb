''' <summary>
''' Property attribute describing how the property appears as a column in a named grid. Because
''' AllowMultiple is set, one property can carry several instances, one per grid name, each with its
''' own settings. The grid name is fixed by the constructor. All other settings are optional named
''' arguments whose defaults live in the fields, so a usage that names only the grid still yields a
''' complete description.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)> _
Public NotInheritable Class CustomColumnDisplayAttribute
   Inherits Attribute

   ''' <summary>
   ''' This field has no setter, so it is the one required value and cannot change after the
   ''' attribute is built.
   ''' </summary>
   Private _strGridName As String
   ''' <summary>
   ''' Text settings start as String.Empty rather than Nothing, so readers get an empty string when
   ''' a usage leaves them out.
   ''' </summary>
   Private _DisplayName As String = String.Empty
   Private _ColumnHeader As String = String.Empty
   Private _DefaultColumn As DefaultColumnValue = DefaultColumnValue.None
   Private _DisableColumn As Boolean
   Private _OrderNumber As Integer
   ''' <summary>
   ''' Starts True, unlike the other Boolean flags, so this setting stays on unless a usage sets it
   ''' to False.
   ''' </summary>
   Private _GridSettingsVisibility As Boolean = True
   Private _Required As Boolean = False
   Private _CellTemplate As String = String.Empty
   Private _CellEditingTemplate As String = String.Empty
   Private _Sonderfunktion As Boolean
   Private _ValueConverter As String = String.Empty

   ''' <summary>
   ''' None is the zero value and the field default, which keeps "not specified" apart from an
   ''' explicit True or False, something a plain Boolean could not express.
   ''' </summary>
   Public Enum DefaultColumnValue
      None = 0
      [True] = 1
      [False] = 2
   End Enum

   Public Sub New(ByVal GridName As String)
      _strGridName = GridName
   End Sub

   Public ReadOnly Property GridName() As String
      Get
         Return _strGridName
      End Get
   End Property

   Public Property DisplayName() As String
      Get
         Return _DisplayName
      End Get
      Set(ByVal value As String)
         _DisplayName = value
      End Set
   End Property

   Public Property ColumnHeader() As String
      Get
         Return _ColumnHeader
      End Get
      Set(ByVal value As String)
         _ColumnHeader = value
      End Set
   End Property

   Public Property DefaultColumn() As DefaultColumnValue
      Get
         Return _DefaultColumn
      End Get
      Set(ByVal value As DefaultColumnValue)
         _DefaultColumn = value
      End Set
   End Property

   Public Property DisableColumn() As Boolean
      Get
         Return _DisableColumn
      End Get
      Set(ByVal value As Boolean)
         _DisableColumn = value
      End Set
   End Property

   Public Property OrderNumber() As Integer
      Get
         Return _OrderNumber
      End Get
      Set(value As Integer)
         _OrderNumber = value
      End Set
   End Property

   Public Property GridSettingsVisibility() As Boolean
      Get
         Return _GridSettingsVisibility
      End Get
      Set(value As Boolean)
         _GridSettingsVisibility = value
      End Set
   End Property

   Public Property Required() As Boolean
      Get
         Return _Required
      End Get
      Set(value As Boolean)
         _Required = value
      End Set
   End Property

   Public Property CellTemplate() As String
      Get
         Return _CellTemplate
      End Get
      Set(value As String)
         _CellTemplate = value
      End Set
   End Property

   Public Property CellEditingTemplate() As String
      Get
         Return _CellEditingTemplate
      End Get
      Set(value As String)
         _CellEditingTemplate = value
      End Set
   End Property

   Public Property Sonderfunktion() As Boolean
      Get
         Return _Sonderfunktion
      End Get
      Set(value As Boolean)
         _Sonderfunktion = value
      End Set
   End Property

   Public Property ValueConverter() As String
      Get
         Return _ValueConverter
      End Get
      Set(value As String)
         _ValueConverter = value
      End Set
   End Property

End Class
