''' <summary>
''' Abstract base for property attributes that store one Mode value, fixed at construction and
''' exposed through IModeAttr.
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public MustInherit Class ModeAttribute
   Inherits Attribute
   Implements IModeAttr

   Private _enuMode As Mode

   Protected Sub New(ByVal Mode As Mode)
      _enuMode = Mode
   End Sub

   Public ReadOnly Property Mode() As Mode Implements IModeAttr.Mode
      Get
         Return _enuMode
      End Get
   End Property

End Class
