''' <summary>
''' Kennzeichnung, die Eigenschaft wir bei einer Änderung vom ChangeTrackingService aufgezeichnet.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class ChangeTrackingAttribute
   Inherits ModeAttribute
   Implements IChangeTrackingAttr

   ''' <summary>
   ''' Mode is required. There is no parameterless constructor, so every usage must name one.
   ''' </summary>
   Public Sub New(ByVal Mode As Mode)
      MyBase.New(Mode)
   End Sub
End Class
