''' <summary>
''' Marker attribute for properties; it carries no data, so only its presence counts.
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class ExcludeFromRecursionAttribute
   Inherits Attribute
End Class
