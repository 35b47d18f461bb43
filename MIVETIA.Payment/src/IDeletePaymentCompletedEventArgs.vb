''' <summary>
''' Describes the result of a delete-payment action, adding transaction details and printout items
''' to the common result fields.
''' </summary>
Public Interface IDeletePaymentCompletedEventArgs
    Inherits IActionCompletedEventArgs

    ReadOnly Property TransactionInfo() As ITransactionInfo
    ReadOnly Property Printout() As IEnumerable(Of IPrintoutItem)
End Interface
