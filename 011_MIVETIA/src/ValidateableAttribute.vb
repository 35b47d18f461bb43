''' <summary>
''' Kennzeichnet, für welche OperationsMode die Eigenschaft eine Validation durchzuführen ist. 
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class ValidateableAttribute
   Inherits Attribute
   Implements IValidateableAttr

   Private _booIsValidateable As Boolean


   ''' <summary>
   ''' Holds a plain flag that is fixed at construction. Unlike NavigationPropertyAttribute, it
   ''' does not depend on any Mode.
   ''' </summary>
   Public Sub New(ByVal IsValidateable As Boolean)
      _booIsValidateable = IsValidateable
   End Sub

   Public ReadOnly Property IsValidateable() As Boolean Implements IValidateableAttr.IsValidateable
      Get
         Return _booIsValidateable
      End Get
   End Property

End Class
