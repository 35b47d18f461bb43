''' <summary>
''' Names the actions that can be requested, with explicit, non-contiguous codes such as 10, 101 and
''' 199.
''' </summary>
Public Enum ActionCode
    None = 0
    LogOn = 1
    LogOff = 2
    Payment = 10
    DeletePayment = 11
    Refund = 12
    RepeatReceipt = 13
    TelephonicAuthorisation = 14
    EndOfDay = 101
    GetTransactions = 102
    Diagnostics = 199
End Enum
