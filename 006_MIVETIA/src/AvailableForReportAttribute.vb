''' <summary>
''' Attribute for properties or classes carrying an optional alternative variable name, empty unless
''' set.
''' </summary>
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class)> _
Public NotInheritable Class AvailableForReportAttribute
    Inherits Attribute


    Public Property AlternativeVariableName() As String = String.Empty

End Class
