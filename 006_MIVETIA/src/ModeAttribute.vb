''' <summary>
''' Abstract base for property attributes that hold a Mode, fixed at construction and exposed
''' through IModeAttr.
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public MustInherit Class ModeAttribute
    Inherits Attribute
    Implements IModeAttr

    Protected Sub New(ByVal Mode As MIVETIA.Mode)
        _enuMode = Mode
    End Sub

    Private _enuMode As Mode

    Public ReadOnly Property Mode() As Mode Implements IModeAttr.Mode
        Get
            Return _enuMode
        End Get
    End Property
End Class
