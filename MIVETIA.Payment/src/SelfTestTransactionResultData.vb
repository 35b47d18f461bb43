''' <summary>
''' Self-test result carrying only the status fields inherited from TransactionStatus.
''' </summary>
Public Class SelfTestTransactionResultData
    Inherits TransactionStatus

End Class
