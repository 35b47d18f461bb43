''' <summary>
''' Kennzeichnet, die KappsungsCollection
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class StoreReadOnlyAttribute
   Inherits Attribute
End Class
