' Exposes one object through the Data dependency property on a Freezable, so a value set by
' binding can be reached wherever this instance is referenced.
Imports System.Windows

Public Class BindingProxy : Inherits Freezable

    Public Shared ReadOnly DataProperty As DependencyProperty = DependencyProperty.Register("Data", GetType(Object), GetType(BindingProxy), New UIPropertyMetadata(Nothing))

    ''' <summary>
    ''' Freezable requires this override to create new instances when it clones.
    ''' </summary>
    Protected Overrides Function CreateInstanceCore() As Freezable
        Return New BindingProxy()
    End Function

    Public Property Data As Object
        Get
            Return GetValue(DataProperty)
        End Get
        Set(value As Object)
            SetValue(DataProperty, value)
        End Set
    End Property

End Class
