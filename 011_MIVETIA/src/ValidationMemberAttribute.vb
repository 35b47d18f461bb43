''' <summary>
''' Kennzeichnet einzelne Felder als zu überprüfende Validationsbasis
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Field)> _
Public NotInheritable Class ValidationMemberAttribute
   Inherits Attribute
End Class
