''' <summary>
''' Extends IActionData without new members, so IActionData's contract is its whole contract.
''' </summary>
Public Interface IRepeatReceiptActionData
    Inherits IActionData
End Interface
