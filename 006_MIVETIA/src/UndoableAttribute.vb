''' <summary>
''' Attribute that marks a property as undoable. It combines a Mode, kept by the ModeAttribute base,
''' with an OrderNumber exposed through IUndoableAttr. Overloads that leave out Mode use
''' Mode.Complete, and those that leave out OrderNumber keep 0.
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class UndoableAttribute
    Inherits ModeAttribute
    Implements IUndoableAttr


    Private _intOrderNumber As Integer


    Public Sub New(ByVal Mode As Mode)
        MyBase.New(Mode)
    End Sub


    ''' <summary>
    ''' Mode.Complete with OrderNumber 0.
    ''' </summary>
    Public Sub New()
        Me.New(Mode.Complete)
    End Sub


    Public Sub New(ByVal OrderNumber As Integer)
        Me.New(Mode.Complete, OrderNumber)
    End Sub


    ''' <summary>
    ''' Runs the base-class Mode setup first, then sets the order number.
    ''' </summary>
    Public Sub New(ByVal Mode As Mode, ByVal OrderNumber As Integer)
        Me.New(Mode)
        _intOrderNumber = OrderNumber
    End Sub


    Public ReadOnly Property OrderNumber As Integer Implements IUndoableAttr.OrderNumber
        Get
            Return _intOrderNumber
        End Get
    End Property

End Class
