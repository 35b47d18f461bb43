''' <summary>
''' Kennzeichnet eine Eigenschaft als Referenz, die für das Update, Delete, Undo entsprechend zu verfahren ist.
'''  -- IsValidateable --
''' NavigationProperty ist für Update während Complete per default True
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class NavigationPropertyAttribute
   Inherits ModeAttribute
   Implements IUndoableAttr, IChangeTrackingAttr, IValidateableAttr

   Private _booIsValidateable As Boolean
   Private _intOrderNumber As Integer

   ''' <summary>
   ''' The default is Mode.Complete with OrderNumber 0, so validation is on.
   ''' </summary>
   Public Sub New()
      Me.New(Mode.Complete)
   End Sub

   ''' <summary>
   ''' IsValidateable is true only for Mode.Complete. Any other Mode turns validation off, and no
   ''' constructor sets it separately.
   ''' </summary>
   Public Sub New(ByVal Mode As Mode)
      MyBase.New(Mode)
      _booIsValidateable = (Mode = Mode.Complete)
   End Sub

   Public Sub New(ByVal OrderNumber As Integer)
      Me.New(Mode.Complete, OrderNumber)
   End Sub

   ''' <summary>
   ''' Chains through New(Mode) so the validation flag is derived before the order number is
   ''' stored.
   ''' </summary>
   Public Sub New(ByVal Mode As Mode, ByVal OrderNumber As Integer)
      Me.New(Mode)
      _intOrderNumber = OrderNumber
   End Sub

   Public ReadOnly Property OrderNumber() As Integer Implements IUndoableAttr.OrderNumber
      Get
         Return _intOrderNumber
      End Get
   End Property

   Public ReadOnly Property IsValidateable() As Boolean Implements IValidateableAttr.IsValidateable
      Get
         Return _booIsValidateable
      End Get
   End Property
End Class
