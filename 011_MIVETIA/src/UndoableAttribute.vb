''' <summary>
''' Kennzeichnung der Eigenschaften, die durch undo zurückgesetzt werden können
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class UndoableAttribute
   Inherits ModeAttribute
   Implements IUndoableAttr

   ''' <summary>
   ''' Stays 0 when only the Mode constructor is used.
   ''' </summary>
   Private _intOrderNumber As Integer

   Public Sub New(ByVal Mode As Mode)
      MyBase.New(Mode)
   End Sub

   ''' <summary>
   ''' Giving only an order number implies Mode.Complete. The call chains through the two-argument
   ''' constructor, which first sets the mode through the base and then stores the number.
   ''' </summary>
   Public Sub New(ByVal OrderNumber As Integer)
      Me.New(Mode.Complete, OrderNumber)
   End Sub


   Public Sub New(ByVal Mode As Mode, ByVal OrderNumber As Integer)
      Me.New(Mode)
      _intOrderNumber = OrderNumber
   End Sub

   Public ReadOnly Property OrderNumber() As Integer Implements IUndoableAttr.OrderNumber
      Get
         Return _intOrderNumber
      End Get
   End Property

End Class
