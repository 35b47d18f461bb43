''' <summary>
''' Attribute for navigation properties holding a Mode, an order number and a validateable flag,
''' exposed through the undo, change-tracking and validation attribute interfaces.
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class NavigationPropertyAttribute
    Inherits ModeAttribute
    Implements IUndoableAttr, IChangeTrackingAttr, IValidateableAttr


    Public Sub New()
        Me.New(MIVETIA.Mode.Complete)
    End Sub
    ''' <summary>
    ''' IsValidateable is True only for Mode.Complete; any other mode gives False, and the
    ''' parameterless overload therefore gives True.
    ''' </summary>
    Public Sub New(ByVal Mode As MIVETIA.Mode)
        MyBase.New(Mode)
        _booIsValidateable = Mode = MIVETIA.Mode.Complete
    End Sub

    Public Sub New(ByVal OrderNumber As Integer)
        Me.New(MIVETIA.Mode.Complete, OrderNumber)
    End Sub

    ''' <summary>
    ''' Chains through New(Mode) so the flag is derived first; overloads without an order number
    ''' leave it at 0.
    ''' </summary>
    Public Sub New(ByVal Mode As MIVETIA.Mode, ByVal OrderNumber As Integer)
        Me.New(Mode)
        _intOrderNumber = OrderNumber
    End Sub

    Private _booIsValidateable As Boolean
    Private _intOrderNumber As Integer

    Public ReadOnly Property OrderNumber() As Integer _
            Implements IUndoableAttr.OrderNumber
        Get
            Return _intOrderNumber
        End Get
    End Property
    Public ReadOnly Property IsValidateable() As Boolean _
            Implements IValidateableAttr.IsValidateable
        Get
            Return _booIsValidateable
        End Get
    End Property
End Class
