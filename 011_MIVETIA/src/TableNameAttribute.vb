''' <summary>
''' Kennzeichnung der Tabellenname, mit der die Grunddaten assoziiert werden.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
 Public NotInheritable Class TableNameAttribute
   Inherits Attribute

   ''' <summary>
   ''' Set only by the constructor, so each marked class names exactly one table.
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
   ''' Optional named argument; it stays Nothing unless the attribute usage sets it.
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
