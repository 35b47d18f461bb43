''' <summary>
''' Declares nothing beyond IActionData; a value can be tested against this type.
''' </summary>
Public Interface IGetTransactionsActionData
    Inherits IActionData
End Interface
