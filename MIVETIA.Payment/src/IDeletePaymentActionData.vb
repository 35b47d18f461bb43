''' <summary>
''' Describes input for a delete-payment action, adding the PTReceiptID of the payment concerned.
''' </summary>
Public Interface IDeletePaymentActionData
    Inherits IActionData

    ReadOnly Property PTReceiptID As Long

End Interface
