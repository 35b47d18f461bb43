''' <summary>
''' Kennzeichnung der Tabellenname, mit der die Grunddaten assoziiert werden.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
 Public NotInheritable Class TableNameAutoIDAttribute
   Inherits Attribute

   ''' <summary>
   ''' Fixed at construction; this is the attribute's single required value.
   ''' </summary>
   Private _strTableName As String
   Private _KeyAutoID As String

   Public Sub New(ByVal TableName As String)
      _strTableName = TableName

   End Sub

   Public ReadOnly Property TableName() As String
      Get
         Return _strTableName
      End Get
   End Property

   ''' <summary>
   ''' Settable only as a named argument in the usage; otherwise it remains Nothing.
   ''' </summary>
   Public Property KeyAutoID As String
      Get
         Return _KeyAutoID
      End Get
      Set(value As String)
         _KeyAutoID = value
      End Set
   End Property


End Class
