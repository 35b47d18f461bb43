''' <summary>
''' Attribute that fixes a property's IsValidateable flag in its constructor and exposes it
''' read-only through IValidateableAttr.
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class ValidateableAttribute
    Inherits Attribute
    Implements IValidateableAttr

    Private _booIsValidateable As Boolean

    Public Sub New(ByVal IsValidateable As Boolean)
        _booIsValidateable = IsValidateable
    End Sub


    Public ReadOnly Property IsValidateable As Boolean Implements IValidateableAttr.IsValidateable
        Get
            Return _booIsValidateable
        End Get
    End Property

End Class
